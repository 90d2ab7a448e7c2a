''' <summary>
''' Builds, copies and prunes trees of dynNode objects that represent folders and files.
''' CreateNewRoot gives an initialised root, and NodeTreeDuplicate copies a source node's children
''' under a target node depth-first, so the target mirrors the source hierarchy. While copying, it
''' advances the shared progress counters in myPathType or myFileType and refreshes frmProgress.
''' KillChildNodeAllUnChecked strips unchecked children, and ParentNodeChecked checks a node and its
''' unchecked ancestors while counting them. Each routine appends exceptions to the shared ErrInfo
''' instead of raising them, so a failure can leave a tree partly processed.
''' </summary>
Module modNode

    Friend Function CreateNewRoot(Optional ByVal key As String = Nothing, Optional ByVal Text As String = Nothing) As dynNode
        Dim dn As New dynNode

        dn.init(key, Text)
        CreateNewRoot = dn
    End Function

    ''' <summary>把原節點樹目錄與檔案副本成為新的節點，不追究父子節點關係</summary>
    ''' <param name="cNdSource">源節點樹（含目錄與檔案）</param>
    ''' <param name="cNdTarget">目標節點樹（含目錄與檔案）</param>
    Friend Sub NodeTreeDuplicate(ByRef cNdSource As dynNode, ByRef cNdTarget As dynNode, ByVal bPathType As Boolean, ByVal bFirst As Boolean)
        Dim cSub As dynNode, cNew As dynNode
        Dim pCou As Integer, i As Integer

        Try
            With cNdSource.nodes
                pCou = .count
                For i = 1 To pCou
                    ' Path copies and first passes count against myPathType and pass True to the
                    ' progress bar; other copies use myFileType and pass False.
                    If bPathType Then
                        myPathType.pProg += 1
                        If myPathType.pProg Mod 10 = 0 Then
                            System.Windows.Forms.Application.DoEvents()
                            ' The bar refreshes only when the counter reaches a multiple of 10.
                            ' For example, pProg 40 of tProg 160 shows "25.00%".
                            frmProgress.DisplayProgressBar(lanNode(0), Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                        End If
                    ElseIf bFirst Then
                        myPathType.pProg += 1
                        If myPathType.pProg Mod 10 = 0 Then
                            System.Windows.Forms.Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNode(0), Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                        End If
                    Else
                        myFileType.pProg += 1
                        If myFileType.pProg Mod 10 = 0 Then
                            System.Windows.Forms.Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNode(0), Format(myFileType.pProg / myFileType.tProg * 100, "00.00") & "%", False)
                        End If
                    End If

                    cSub = .item(i)
                    ' Folders and files copy the same fields except fileSize, which only files
                    ' get. Only folders with children recurse, and each recursion uses the new
                    ' copy as its target.
                    If cSub.dirMark Then
                        cNew = cNdTarget.nodes.add(, , cSub.key, cSub.text)
                        With cNew
                            .dirMark = cSub.dirMark
                            .chkBoxChecked = cSub.chkBoxChecked
                            .imgIndex = cSub.imgIndex
                            .mTime = cSub.mTime
                                .pMFT = cSub.pMFT
                                .pPart = cSub.pPart
                                .startCluNumFAT32 = cSub.startCluNumFAT32
                                .parCluNumFAT32 = cSub.parCluNumFAT32
                                .fileRecNumNTFS = cSub.fileRecNumNTFS
                                .parRecNumNTFS = cSub.parRecNumNTFS
                        End With
                        If cSub.children > 0 Then
                            Call NodeTreeDuplicate(cSub, cNew, bPathType, bFirst)
                        End If
                    Else
                        cNew = cNdTarget.nodes.add(, , cSub.key, cSub.text)
                        With cNew
                            .dirMark = cSub.dirMark
                            .chkBoxChecked = cSub.chkBoxChecked
                            .imgIndex = cSub.imgIndex
                            .mTime = cSub.mTime
                            .fileSize = cSub.fileSize
                                .pMFT = cSub.pMFT
                                .pPart = cSub.pPart
                                .startCluNumFAT32 = cSub.startCluNumFAT32
                                .parCluNumFAT32 = cSub.parCluNumFAT32
                                .fileRecNumNTFS = cSub.fileRecNumNTFS
                                .parRecNumNTFS = cSub.parRecNumNTFS
                        End With
                    End If
                Next
            End With
        Catch myErr As Exception

            ' An error ends this level's loop, so later siblings are not copied. A caller's loop,
            ' if any, still goes on.
            ErrInfo &= "modNode<NodeTreeDuplicate>: " & myErr.ToString & vbNewLine

        End Try

    End Sub

    ''' <summary>刪除沒有被勾選之節點</summary>
    Public Sub KillChildNodeAllUnChecked(ByVal Parent As dynNode)
        Dim kid As dynNode
        ' kidDel gathers the 1-based positions of unchecked children, so nothing is removed while
        ' the loop is still indexing.
        Dim kidDel() As Integer = Nothing, iDelCou As Integer, i As Integer

        Try 'Get collection of node keys
            For i = 1 To Parent.children
                kid = Parent.nodes.item(i)

                If Not kid.chkBoxChecked Then 'if this node isn't checked, then delete it
                    iDelCou += 1
                    ReDim Preserve kidDel(iDelCou - 1)
                    kidDel(iDelCou - 1) = i
                ElseIf kid.dirMark And kid.children > 0 Then
                    KillChildNodeAllUnChecked(kid)  'else chk children
                End If
            Next

            If iDelCou > 0 Then 'Removes node from collection after killing
                ' Removing from the highest position down keeps the stored positions valid. With
                ' unchecked children at 2 and 5, removing 2 first would shift the old 5 to 4.
                For i = iDelCou - 1 To 0 Step -1
                    Parent.nodes.remove(Parent.nodes.item(kidDel(i)).key)
                Next
            End If
        Catch myErr As Exception

            ErrInfo &= "modNode<KillChildNodeAllUnChecked>: " & myErr.ToString & vbNewLine

        End Try

    End Sub

    Public Sub ParentNodeChecked(ByRef dn As dynNode, ByVal bPathType As Boolean)
        Dim bChkFlag As Boolean

        Try
            ' The state is saved before setting it, so only an unchecked-to-checked change is
            ' counted.
            bChkFlag = dn.chkBoxChecked

            dn.chkBoxChecked = True
            ' Climbing stops at the first node that was already checked. For example, if dn and
            ' its parent are unchecked and the grandparent is checked, tCopyFolderNum rises by 2.
            If bChkFlag = False Then
                If bPathType Then
                    myPathType.tCopyFolderNum += 1
                Else
                    myFileType.tCopyFolderNum += 1
                End If
                ' A root has no parent to climb to.
                If Not dn.isRoot Then
                    ParentNodeChecked(dn.parent, bPathType)
                End If
            End If
        Catch myErr As Exception
            ErrInfo &= "modNode<ParentNodeChecked>: " & myErr.ToString & vbNewLine
        End Try

    End Sub

End Module
