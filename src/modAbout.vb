''' <summary>
''' Product name, version label and vendor web addresses shared program-wide as constants.
''' </summary>
Module modAbout
	Public Const eSoftware = "GetLostData"
	Public Const eSoftwareVersion = "GetLostData 3.6"
	Public Const eWebPage = "http://www.vendor.example"
	Public Const eBuyNowPage = "http://www.vendor.example"
    Public Const eSoftwareVerification = "GetLostData, http://www.vendor.example"
End Module
