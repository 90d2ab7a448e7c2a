' Builds a tree of nodes. Each node owns a dynNodes collection of its children and keeps a link to
' its parent, while the top node holds the tree-wide settings: the last ID handed out and the
' duplicate-key switch. A node needs its parent set, through fInit or parent, before init runs,
' because init uses the parent to tell a root from a child and to draw the next ID from the root.
' Lookups by ID or key climb to the root with root() and then descend through localFindID,
' localFindKey or localKeyExists, passing between each node and its collection. Bad input to keys
' and lookups shows a warning and ends the whole program instead of returning an error.
Option Strict On
Option Explicit On

Public Class dynNode
    Private m_index As Integer
    ''' <summary>
    ''' The collection is created with this node as its owner, so every node, even a leaf, has a
    ''' children collection from the start.
    ''' </summary>
    Private m_node As New dynNodes(Me)
    Private m_ID As Integer
    ' The highest ID given in the tree, kept on its root.
    Private m_lastID As Integer
    Private m_key As String
    ''' <summary>
    ''' Lower-case copy of the key. Every key comparison uses it, so keys are unique without regard
    ''' to case.
    ''' </summary>
    Private m_keyLC As String
    Private m_text As String
    Private m_dirMark As Boolean
    Private m_locked As Boolean
    Private m_deleting As Boolean
    Private m_clsTerminating As Boolean
    Private m_parent As dynNode
    ''' <summary>
    ''' Set only on the top node by buildGlobals. Children leave it Nothing and reach the root
    ''' through their parent chain.
    ''' </summary>
    Private m_root As dynNode
    ''' <summary>
    ''' Read and written only on the node with ID 1, and other nodes forward to it, so the switch
    ''' applies to the whole tree.
    ''' </summary>
    Private m_keyCheck As Boolean = True
    Private m_chkBoxChecked As Boolean
    ''' <summary>
    ''' This field and the ones below are only stored for callers; no method of this class reads
    ''' them.
    ''' </summary>
    Private m_mTime As String
    Private m_fileSize As Long
    Private m_startCluNumFAT32, m_parCluNumFAT32, m_fileRecNumNTFS, m_parRecNumNTFS As Long
    Private m_pMFT As Integer, m_part As Integer, m_imgIndex As Integer

    ''' <summary>
    ''' Not referenced anywhere in this class.
    ''' </summary>
    Public Enum dynNodeRelationship
        dynNodeChild = 4
    End Enum

    ''' <summary>
    ''' The ID is fixed before the key is assigned, so an empty key can become the new ID. For
    ''' example, in a tree whose last ID is 6, a child given key "" gets ID 7 and key "7".
    ''' </summary>
    Public Sub init(Optional ByVal key As String = "", Optional ByVal Text As String = "")
        m_text = Text
        If m_parent Is Nothing Then
            buildGlobals()
        Else
            ' A child takes the next ID of its tree, so no two nodes of a tree share one.
            With m_parent.root
                .m_lastID += 1
                m_ID = .m_lastID
            End With
        End If
        Me.key = key
    End Sub

    ''' <summary>
    ''' Makes this node its own root and starts IDs at 1, which is also how isRoot and keyChecks
    ''' recognize the top node.
    ''' </summary>
    Private Sub buildGlobals()
        m_root = Me
        m_ID = 1
        m_lastID = 1
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            ID = m_ID
        End Get
    End Property

    Public Property key() As String
        Get
            key = m_key
        End Get
        Set(ByVal Value As String)
            Dim tK As String, tKLC As String
            ' A Nothing value is treated as an empty string and outer spaces are dropped, so "
            ' Docs " is stored as "Docs" with lookup form "docs".
            tK = If(Value, "").Trim
            If tK.Length = 0 Then
                IDKey()
            Else
                tKLC = tK.ToLower
                ' User keys may not start with a digit. Keys made by IDKey consist only of digits,
                ' so user keys and ID keys can never collide.
                If IsNumeric(Left(tKLC, 1)) Then
                    MessageBox.Show("User key is numeric", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End
                Else
                    'check for duplicate and exit if one is found
                    If Me.keyChecks Then
                        ' The search starts at the root, so the key must be unique across the
                        ' whole tree, not just among siblings.
                        If keyExists(tKLC) Then
                            MessageBox.Show("Key already exists", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End
                        End If
                    End If
                    m_key = tK
                    m_keyLC = tKLC
                End If
            End If
        End Set
    End Property

    Public Property text() As String
        Get
            text = m_text
        End Get
        Set(ByVal Value As String)
            m_text = Value
        End Set
    End Property

    Public Overloads Property dirMark() As Boolean
        Get
            dirMark = m_dirMark
        End Get
        Set(ByVal Value As Boolean)
            m_dirMark = Value
        End Set
    End Property

    Public Function SortChildren(Optional ByVal SortAllGenerations As Boolean = False, Optional ByVal ReverseOrder As Boolean = False) As Boolean
        SortChildren = Me.nodes.sortChildren(SortAllGenerations, ReverseOrder)
    End Function

    Public Property Locked() As Boolean
        Get
            Locked = m_locked
        End Get
        Set(ByVal Value As Boolean)
            m_locked = Value
        End Set
    End Property

    Public ReadOnly Property nodes() As dynNodes
        Get
            nodes = m_node
        End Get
    End Property

    Public Property parent() As dynNode
        Get
            parent = m_parent
        End Get
        Set(value As dynNode)
            m_parent = value
        End Set
    End Property

    Public Function children() As Integer
        children = nodes.count
    End Function

    Public Function isRoot() As Boolean
        ' Relies on the root always getting ID 1 and children getting IDs from 2 upward.
        If m_ID = 1 Then isRoot = True Else isRoot = False
    End Function

    Public Function root() As dynNode
        ' Climbs parent links to the top node, whose m_root points to itself.
        If m_parent Is Nothing Then root = m_root Else root = m_parent.root
    End Function

    Public Function findID(ByVal ID As Integer) As dynNode
        ' IDs below 1 or above the highest ID given in the tree end the program.
        If ID < 1 Or ID > root.m_lastID Then
            MessageBox.Show("Id is out of range", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        Else
            ' Searches from the root, so any node can find any other in its tree.
            Return root.localFindID(ID)
        End If
        Return Nothing
    End Function

    Public Function findIDLocal(ByVal ID As Integer) As dynNode
        ' The range check uses the tree-wide last ID, even though only this node and its
        ' descendants are searched.
        If ID < 1 Or ID > root.m_lastID Then
            MessageBox.Show("Id is out of range", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        Else
            Return localFindID(ID)
        End If
        Return Nothing
    End Function

    Public Function findKey(ByVal key As String) As dynNode
        Dim lcKey As String
        ' Trimming and lower-casing match the stored lower-case keys, so "Docs " finds a node
        ' keyed "docs".
        lcKey = LCase(Trim(key))
        If Len(lcKey) = 0 Then
            MessageBox.Show("Key parameter is blank", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        Else
            Return root.localFindKey(lcKey)
        End If
        Return Nothing
    End Function

    Public Function findKeyLocal(ByVal key As String) As dynNode
        Dim lcKey As String
        lcKey = LCase(Trim(key))
        If Len(lcKey) = 0 Then
            MessageBox.Show("Key parameter is blank", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        Else
            ' Searches only this node and its descendants.
            Return localFindKey(lcKey)
        End If
        Return Nothing
    End Function

    Public Property keyChecks() As Boolean
        Get
            If m_ID = 1 Then
                keyChecks = m_keyCheck
            Else
                ' Walks up one parent at a time until the node with ID 1 answers.
                keyChecks = m_parent.keyChecks
            End If
        End Get
        Set(ByVal Value As Boolean)
            If m_ID = 1 Then
                m_keyCheck = Value
            Else
                root.keyChecks = Value
            End If
        End Set
    End Property

    Public Function keyExists(ByVal key As String) As Boolean
        Dim lcKey As String
        ' Normalized the same way as in the key setter, so comparisons match the stored lower-case
        ' keys.
        lcKey = key.Trim.ToLower
        If lcKey.Length = 0 Then
            MessageBox.Show("Key parameter is blank", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        Else
            Return root.localKeyExists(lcKey)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Collects every node in this subtree whose dirMark is set, depth-first, with each node placed
    ''' before its descendants.
    ''' </summary>
    Friend Function getFolderAllMarked() As dynNode()
        Dim nodeBase() As dynNode
        Dim subNodes() As dynNode
        Dim i As Integer, n As Integer, _n As Integer, nCount As Integer
        nodeBase = New dynNode() {}
        If dirMark Then
            ReDim nodeBase(0)
            nodeBase(0) = Me
            nCount = 1
        Else
            nCount = 0
        End If
        ' loop through nodes collection
        With m_node
            ' Children are read by index from 1 to count.
            For n = 1 To .count
                subNodes = .Item(n).getFolderAllMarked
                ' A child subtree with no marked nodes returns an empty array whose upper bound is
                ' -1. The ReDim then keeps the current size, the copy loop does not run, and
                ' nCount grows by 0. For example, with nCount 2 and a child returning three nodes,
                ' _n is 2, the array grows to indexes 0..4 and nCount becomes 5.
                _n = subNodes.GetUpperBound(0)
                ReDim Preserve nodeBase(nCount + _n)
                For i = 0 To _n
                    nodeBase(nCount + i) = subNodes(i)
                Next i
                nCount += _n + 1
            Next n
        End With
        Return nodeBase
    End Function

    Friend Sub fInit(ByVal ParentClass As dynNode, ByVal key As String, ByVal Text As String)
        ' The parent must be set before init, so that init takes the child branch and draws the
        ' next ID from the root.
        m_parent = ParentClass
        init(key, Text)
    End Sub

    Friend Function localFindID(ByVal ID As Integer) As dynNode
        If ID = m_ID Then
            Return Me
        Else
            ' Not this node, so the children collection continues the search.
            Return nodes.localFindID(ID)
        End If
    End Function

    Friend Function localFindKey(ByVal lcKey As String) As dynNode
        ' StrComp returns 0 for an exact match, and both sides are already lower case.
        If StrComp(lcKey, m_keyLC) = 0 Then
            Return Me
        Else
            Return m_node.localFindKey(lcKey)
        End If
    End Function

    Friend Function localKeyExists(ByVal lcKey As String) As Boolean
        If StrComp(lcKey, m_keyLC) = 0 Then
            Return True
        Else
            Return nodes.localKeyExists(lcKey)
        End If
    End Function

    Friend Property deleting() As Boolean
        Get
            deleting = m_deleting
        End Get
        Set(ByVal Value As Boolean)
            ' A locked node ignores a request to set deleting to True, while setting it to False
            ' always goes through.
            If Not (m_locked And Value) Then m_deleting = Value
        End Set
    End Property

    Friend Property classTerminating() As Boolean
        Get
            classTerminating = m_clsTerminating
        End Get
        Set(ByVal Value As Boolean)
            m_clsTerminating = Value
        End Set
    End Property

    Friend Sub IDKey()
        ' Uses the ID as the key, for example ID 12 gives key "12", and no duplicate check runs
        ' here.
        m_key = m_ID.ToString
        m_keyLC = m_key
    End Sub

    Friend Property index() As Integer
        Get
            index = m_index
        End Get
        Set(ByVal Value As Integer)
            m_index = Value
        End Set
    End Property

    Public Property chkBoxChecked() As Boolean
        Get
            chkBoxChecked = Me.m_chkBoxChecked
        End Get
        Set(value As Boolean)
            Me.m_chkBoxChecked = value
        End Set
    End Property

    Public Property mTime() As String
        Get
            Return m_mTime
        End Get
        Set(value As String)
            m_mTime = value
        End Set
    End Property

    Public Property fileSize() As Long
        Get
            Return m_fileSize
        End Get
        Set(value As Long)
            m_fileSize = value
        End Set
    End Property

    Public Property startCluNumFAT32() As Long
        Get
            Return m_startCluNumFAT32
        End Get
        Set(value As Long)
            m_startCluNumFAT32 = value
        End Set
    End Property

    Public Property parCluNumFAT32() As Long
        Get
            Return m_parCluNumFAT32
        End Get
        Set(value As Long)
            m_parCluNumFAT32 = value
        End Set
    End Property

    Public Property fileRecNumNTFS() As Long
        Get
            Return m_fileRecNumNTFS
        End Get
        Set(value As Long)
            m_fileRecNumNTFS = value
        End Set
    End Property

    Public Property parRecNumNTFS() As Long
        Get
            Return m_parRecNumNTFS
        End Get
        Set(value As Long)
            m_parRecNumNTFS = value
        End Set
    End Property

    Public Property imgIndex() As Integer
        Get
            Return m_imgIndex
        End Get
        Set(value As Integer)
            m_imgIndex = value
        End Set
    End Property

    Public Property pMFT() As Integer
        Get
            Return m_pMFT
        End Get
        Set(value As Integer)
            m_pMFT = value
        End Set
    End Property

    Public Property pPart() As Integer
        Get
            Return m_part
        End Get
        Set(value As Integer)
            m_part = value
        End Set
    End Property

End Class
