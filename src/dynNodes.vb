' Holds the ordered children of one dynNode in an array that grows and shrinks in blocks of ten,
' and keeps each child's index equal to its 1-based slot. add works out the owning node from a key
' or an index, and when that owner is another node it hands the insert to the owner's collection.
' clear and remove work down through each child's own collection and keep locked nodes along with
' the nodes above them. item(0) steps through the children with the shared cursor m_localIndex,
' which add, count, clear, remove and indexed or keyed lookups set back to zero.
Option Explicit On
Option Strict On

Public Class dynNodes
    Private m_count As Integer
    Private m_nodes() As dynNode
    Private m_parent As dynNode
    ''' <summary>
    ''' When set, add re-sorts after every insert, in descending order if m_sortDescend is set.
    ''' </summary>
    Private m_sorted As Boolean
    Private m_sortDescend As Boolean
    Private m_localIndex As Integer = 0

    Public Sub New(ByVal ParentClass As dynNode)
        m_count = 0
        m_parent = ParentClass
    End Sub

    ''' <summary>
    ''' Relative is a key (String), a 1-based index into this collection, or 0 for this collection's
    ''' owner. A non-child Relationship moves the owner up to the relative node's parent. On any
    ''' invalid input a message is shown and End stops the whole application, so add never returns
    ''' to the caller.
    ''' </summary>
    Public Function add(Optional ByVal Relative As Object = 0L,
    Optional ByVal Relationship As dynNode.dynNodeRelationship = dynNode.dynNodeRelationship.dynNodeChild,
    Optional ByVal key As String = Nothing, Optional ByVal Text As String = Nothing) As dynNode
        m_localIndex = 0
        Dim relIndex As Integer
        Dim relClass As dynNode
        Dim relship As dynNode.dynNodeRelationship = Relationship

        If VarType(Relative) = VariantType.String Then
            relClass = m_parent.findKey(Relative.ToString)
            If relClass Is Nothing Then
                MessageBox.Show("Not a valid key",
                "GetLostData 3.6",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)
                End
            End If
            If relship <> dynNode.dynNodeRelationship.dynNodeChild Then
                If relClass.ID = 1 Then
                    MessageBox.Show("Cannot have siblings",
                    "GetLostData 3.6",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                    End
                End If
                relIndex = relClass.index
                relClass = relClass.parent
            End If
        Else
            relIndex = CInt(Relative)
            If relIndex <> 0 Then
                If relIndex < 0 Or relIndex > m_count Then
                    MessageBox.Show("Index is out of range",
                    "GetLostData 3.6",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                    End
                End If
                relClass = m_nodes(relIndex - 1)
                If relship <> dynNode.dynNodeRelationship.dynNodeChild Then
                    relClass = relClass.parent
                End If
            Else
                If relship = dynNode.dynNodeRelationship.dynNodeChild Then
                    relClass = m_parent
                Else
                    relClass = m_parent.parent
                    If relClass Is Nothing Then
                        MessageBox.Show("Root-level node",
                        "GetLostData 3.6",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                        End
                    End If
                End If
            End If
        End If

        ' A node that goes under another owner is added through that owner's own collection.
        If relClass IsNot m_parent Then Return relClass.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, key, Text)
        ' The new node always goes to slot relClass.children, so an index worked out above only
        ' helps choose the owner.
        relIndex = relClass.children
        ' A blank or missing key skips the duplicate check.
        If If(key, "").Trim.Length <> 0 Then
            If m_parent.root.keyChecks Then
                If m_parent.keyExists(key) Then
                    MessageBox.Show("Same key has been found",
                    "GetLostData 3.6",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                    End
                End If
            End If
        End If
        ' Whenever the count reaches a multiple of ten, capacity grows by ten: at 0 the upper
        ' bound becomes 10 and at 10 it becomes 20. Slot m_count is therefore always free for the
        ' shift below.
        If m_count Mod 10 = 0 Then
            ReDim Preserve m_nodes(m_count + 10)
        End If
        If relIndex < m_count Then
            Dim x As Integer
            ' Copying from the top down moves each node up one slot before anything overwrites it.
            For x = m_count - 1 To relIndex Step -1
                m_nodes(x + 1) = m_nodes(x)
            Next
        End If
        Dim newNode As New dynNode
        m_nodes(relIndex) = newNode
        newNode.fInit(m_parent, key, Text)
        m_count += 1
        ' A sorted collection re-sorts after each insert, and that also renumbers the indices, so
        ' the new node may have moved from its slot.
        If m_sorted Then
            sortChildren(False, m_sortDescend)
        Else
            resetRelationships()
        End If

        Return newNode
    End Function

    ''' <summary>
    ''' Reading the count also restarts the item(0) cursor.
    ''' </summary>
    Public ReadOnly Property count() As Integer
        Get
            m_localIndex = 0
            Return m_count
        End Get
    End Property

    ''' <summary>
    ''' A child is dropped when it is flagged deleting. An unlocked or terminating child gets that
    ''' flag and is emptied first, but its own clear turns the flag back off if a locked descendant
    ''' survives.
    ''' </summary>
    Public Sub clear()
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer

        m_localIndex = 0
        If m_count <> 0 Then
            Dim temp(m_count - 1) As dynNode
            y = 0
            For x = 0 To m_count - 1
                With m_nodes(x)
                    If (Not .Locked) Or .classTerminating Then
                        .deleting = True
                        .nodes.clear()
                    End If
                    If .deleting Then
                        m_nodes(x) = Nothing
                    Else
                        temp(y) = m_nodes(x)
                        y += 1
                    End If
                End With
            Next
            ' The survivors are packed to the front and the array is cut to the next block of ten.
            ' For example, 12 survivors give y = 11 and an upper bound of 20.
            If y <> 0 Then
                If y <> m_count Then
                    m_count = y
                    y -= 1
                    For x = 0 To y
                        m_nodes(x) = temp(x)
                    Next
                    z = (y \ 10) * 10 + 10
                    ReDim Preserve m_nodes(z)
                    resetRelationships()
                End If
                ' A surviving child keeps the owner too, by turning off the deleting flag that the
                ' owner's caller set.
                m_parent.deleting = False
            Else
                m_nodes = Nothing
                m_count = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' A String key is searched from the root, so it can return a node outside this collection, and
    ''' a bad key ends the application. Index 0 returns the next node at the cursor: with two
    ''' children, successive calls give node 1, node 2, then Nothing. An index from 1 to m_count
    ''' restarts the cursor. Other numbers, and any call on an empty collection, give Nothing.
    ''' </summary>
    Default Public Overloads ReadOnly Property item(ByVal IndexOrKey As Object) As dynNode
        Get
            Dim IDX As Integer
            Dim temp As dynNode = Nothing

            If m_count <> 0 Then
                If VarType(IndexOrKey) = VariantType.String Then
                    m_localIndex = 0
                    temp = m_parent.root.findKey(CStr(IndexOrKey))
                    If temp Is Nothing Then
                        MessageBox.Show("Not a valid key",
                        "GetLostData 3.6",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                        End
                    End If
                Else
                    IDX = CInt(IndexOrKey)
                    If IDX = 0 Then
                        If m_localIndex >= m_count Then
                            temp = Nothing
                        Else
                            temp = m_nodes(m_localIndex)
                            m_localIndex += 1
                        End If
                    Else
                        If IDX > 0 And IDX <= m_count Then
                            m_localIndex = 0
                            temp = m_nodes(IDX - 1)
                        End If
                    End If
                End If
            End If
            Return temp
        End Get
    End Property

    ''' <summary>
    ''' An index outside 1 to m_count, and any call on an empty collection, return without doing
    ''' anything.
    ''' </summary>
    Public Sub remove(ByVal IndexOrKey As Object)
        Dim IDX As Integer
        Dim y As Integer
        Dim z As Integer
        m_localIndex = 0

        If m_count <> 0 Then
            If VarType(IndexOrKey) = VariantType.String Then
                Dim zdynNode As dynNode
                Dim temp As dynNode = Nothing

                zdynNode = m_parent
                temp = zdynNode.root.findKey(IndexOrKey.ToString)
                If temp Is Nothing Then
                    MessageBox.Show("Not a valid key",
                    "GetLostData 3.6",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                    End
                End If
                With temp
                    ' The node with ID 1 is never unlinked; when it is unlocked, only its children
                    ' are cleared.
                    If .ID = 1 Then
                        If (Not .Locked) Or .classTerminating Then
                            .deleting = True
                            .nodes.clear()
                        End If
                        If Not .deleting Then Exit Sub
                        temp = Nothing
                        Exit Sub
                    End If
                End With
                ' Any other keyed node is removed by its owner's collection using the node's
                ' 1-based index.
                temp.parent.nodes.remove(temp.index)
                zdynNode = Nothing
                Exit Sub
            Else
                IDX = CInt(IndexOrKey)
            End If
        End If
        If IDX <= 0 Then Exit Sub
        If IDX > m_count Then Exit Sub
        With m_nodes(IDX - 1)
            If (Not .Locked) Or .classTerminating Then
                .deleting = True
                .nodes.clear()
            End If
            If .deleting Then
                m_nodes(IDX - 1) = Nothing
                For y = IDX To m_count - 1
                    m_nodes(y - 1) = m_nodes(y)
                Next
                m_count = m_count - 1
                If m_count <> 0 Then
                    ' The array shrinks to the smallest block of ten that still holds the nodes.
                    ' For example, going from 11 nodes to 10 gives an upper bound of 10.
                    z = (((m_count - 1) \ 10) * 10) + 10
                    If z <> m_nodes.GetUpperBound(0) Then
                        ReDim Preserve m_nodes(z)
                    End If
                    resetRelationships()
                Else
                    m_nodes = Nothing
                End If
            Else
                ' A locked node, or one with a locked descendant, stays, and the owner's deleting
                ' flag is cleared as it is in clear.
                m_parent.deleting = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Each child's index becomes its slot plus one, so three children get 1, 2 and 3.
    ''' </summary>
    Friend Sub resetRelationships()
        Dim x As Integer
        Dim y As Integer

        y = -1
        For x = 0 To m_count - 1
            With m_nodes(x)
                .index = y + 2
                If y + 2 = m_count Then y = -1
            End With
            y += 1
        Next
    End Sub

    ''' <summary>
    ''' Returns False only for an empty collection. Children are ordered by text using a
    ''' case-insensitive StrComp and are swapped when the result equals 1 (ascending) or -1
    ''' (descending), so equal texts never swap.
    ''' </summary>
    Friend Function sortChildren _
    (Optional ByVal SortAllGenerations As Boolean = False,
    Optional ByVal ReverseOrder As Boolean = False) As Boolean
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim zdynNode As dynNode
        Dim SortValue As Integer
        Dim n As Integer
        Dim j As Integer

        If m_count = 0 Then Return False
        If m_count > 1 Then
            If ReverseOrder Then
                SortValue = -1
            Else
                SortValue = 1
            End If

            ' Shell sort algorithm
            n = m_count
            y = n
            Do
                ' The gap halves on each pass, so 5 nodes give gaps 2, 1 and 0. The gap-0 pass
                ' compares each node with itself and moves nothing.
                y \= 2
                z = n - y
                For x = 0 To z - 1
                    j = x
                    Do
                        Dim a As Integer = j + y

                        If StrComp(m_nodes(j).text, m_nodes(a).text,
                        CompareMethod.Text) = SortValue Then
                            zdynNode = m_nodes(j)
                            m_nodes(j) = m_nodes(a)
                            m_nodes(a) = zdynNode
                            ' After a swap, the comparison steps back one gap so the moved node
                            ' keeps sinking along its chain.
                            j -= y
                        Else
                            Exit Do
                        End If
                    Loop While j >= 0
                Next
            Loop While y <> 0
        End If

        If SortAllGenerations Then
            For x = 0 To m_count - 1
                m_nodes(x).nodes.sortChildren(True, ReverseOrder)
            Next
        End If
        ' Renumbering is needed because the swaps leave the index values pointing at old slots.
        resetRelationships()

        Return True
    End Function

    ''' <summary>
    ''' Asks each child in slot order and returns the first result that is not Nothing.
    ''' </summary>
    Friend Function localFindID(ByVal ID As Integer) As dynNode
        Dim x As Integer
        Dim temp As dynNode

        For x = 0 To m_count - 1
            temp = m_nodes(x).localFindID(ID)
            If temp IsNot Nothing Then
                Return temp
            End If
        Next
        Return Nothing
    End Function

    Friend Function localFindKey(ByVal lcKey As String) As dynNode
        Dim x As Integer
        Dim temp As dynNode

        For x = 0 To m_count - 1
            temp = m_nodes(x).localFindKey(lcKey)
            If temp IsNot Nothing Then
                Return temp
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Exit For leaves x at the matching slot, while a full loop, including one over an empty
    ''' collection, ends with x equal to m_count.
    ''' </summary>
    Friend Function localKeyExists(ByVal lcKey As String) As Boolean
        Dim x As Integer

        For x = 0 To m_count - 1
            If m_nodes(x).localKeyExists(lcKey) Then
                Exit For
            End If
        Next
        Return Not (x = m_count)
    End Function

End Class
