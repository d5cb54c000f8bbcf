' Shows a tree with a right-click menu for editing nodes and copying their text to the clipboard.
' In results mode, the menu also builds a list of codes read from leaf-node tags. Codes reach the
' owner through sendGraphCode, either one at a time or as the gathered list, and the list is
' emptied after each send. Lists can be saved to XML and loaded back, and loading sends the list
' at once. Refresh empties the tree and raises refreshTree so the owner can fill it again. Each
' action appends a line to a log shown newest first in rtbLog.
Imports System.Windows.Forms

Public Class frmShowTree
    ''' <summary>
    ''' Read on every right-click, so changing it takes effect on the next menu.
    ''' </summary>
    Public resultsMode As Boolean = False
    ''' <summary>
    ''' Nothing here sets it; it is only passed back through refreshTree.
    ''' </summary>
    Public treeType As Integer

    ''' <summary>
    ''' Handlers receive the same listOfCodes instance, which is cleared as soon as the event
    ''' returns, so a handler must copy the codes to keep them.
    ''' </summary>
    Public Event sendGraphCode(ByVal listOfCodes As List(Of String))
    Public Event refreshTree(ByVal treeType As Integer)

    Private listOfCodes As New List(Of String)
    Private logList As New List(Of String)

    ''' <summary>
    ''' Holds a reference rather than a copy, so edits made to the original before pasting show up
    ''' in the pasted clone.
    ''' </summary>
    Private copiedNode As TreeNode = Nothing


    Private Sub TreeView1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim nodeRightClicked As TreeNode = TreeView1.GetNodeAt(e.X, e.Y)
            ' A right-click on empty space shows no menu.
            If nodeRightClicked Is Nothing Then Exit Sub
            ' The menu handlers act on SelectedNode, so the clicked node must be selected before
            ' the menu opens.
            TreeView1.SelectedNode = nodeRightClicked

            ' The menu is rebuilt on every click, which lets resultsMode add or drop its extra
            ' items.
            ContextMenuStrip1.Items.Clear()
            ContextMenuStrip1.Items.Add("Refresh All Data", Nothing, AddressOf doRefreshTree)
            ContextMenuStrip1.Items.Add(New ToolStripSeparator)
            ContextMenuStrip1.Items.Add("Copy Node", Nothing, AddressOf copyNode)
            ContextMenuStrip1.Items.Add("Paste Node", Nothing, AddressOf pasteNode)
            ContextMenuStrip1.Items.Add("Delete Node", Nothing, AddressOf deleteNode)
            ContextMenuStrip1.Items.Add(New ToolStripSeparator)
            ContextMenuStrip1.Items.Add("Copy This Value", Nothing, AddressOf copyValue)
            ContextMenuStrip1.Items.Add("Copy All Values From This Node (recursive)", Nothing, AddressOf copyAllValues)

            If resultsMode = True Then
                ContextMenuStrip1.Items.Add(New ToolStripSeparator)

                ContextMenuStrip1.Items.Add("Clear List", Nothing, AddressOf clearList)
                ContextMenuStrip1.Items.Add("Save List", Nothing, AddressOf saveList)
                ContextMenuStrip1.Items.Add("Load List", Nothing, AddressOf loadList)

                ContextMenuStrip1.Items.Add(New ToolStripSeparator)

                ContextMenuStrip1.Items.Add("Show All Graphs in List", Nothing, AddressOf showList)
                ContextMenuStrip1.Items.Add("Add This Graph to List", Nothing, AddressOf addGraphToList)

                ContextMenuStrip1.Items.Add(New ToolStripSeparator)

                ContextMenuStrip1.Items.Add("Show This Graph", Nothing, AddressOf showGraph)
            End If

            ' None of the handlers here read this Tag.
            ContextMenuStrip1.Tag = nodeRightClicked.Text.ToString

            Dim i As Integer
            For i = 0 To ContextMenuStrip1.Items.Count - 1
                ContextMenuStrip1.Items(i).ImageTransparentColor = Color.Lime
            Next

            ContextMenuStrip1.Show(Me.PointToScreen(New Point(e.X, e.Y)))
        End If
    End Sub

    Private Sub doRefreshTree(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The tree stays empty unless a handler of refreshTree fills it.
        TreeView1.Nodes.Clear()
        RaiseEvent refreshTree(treeType)
    End Sub

    Private Sub copyNode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        copiedNode = TreeView1.SelectedNode
        ' Root nodes have no Parent, so the null-conditional yields Nothing and the logged text
        ' starts with ", ".
        addLineToLog("Object '" & copiedNode.Parent?.Text & ", " & copiedNode.Text & "' copied.")
    End Sub


    Private Sub copyValue(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim textCopied As String = TreeView1.SelectedNode.Text
        Clipboard.SetDataObject(textCopied)
        addLineToLog("Text '" & textCopied & "' copied to clipboard.")
    End Sub

    Private Sub copyAllValues(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim textToCopy As New System.Text.StringBuilder
        ' Depth 0 leaves the selected node unindented, and its descendants are indented relative
        ' to it.
        parcourNodes(TreeView1.SelectedNode, textToCopy, 0)

        Clipboard.SetDataObject(textToCopy.ToString())

        addLineToLog("Whole tree copied to clipboard.")
    End Sub

    ''' <summary>
    ''' Indents each line with one tab per depth level: emptyEntries holds depth+1 entries, so depth 2
    ''' joins three empties into two tabs.
    ''' </summary>
    Private Sub parcourNodes(ByVal treeNode As TreeNode, ByRef stringBuilder As System.Text.StringBuilder, ByVal depth As Integer)
        Dim emptyEntries(depth) As String
        stringBuilder.Append(String.Join(vbTab, emptyEntries))

        stringBuilder.Append(treeNode.Text + vbCrLf)

        ' Recursion visits children in order, parent before children, so the copied text matches
        ' the tree's display order.
        For i As Integer = 0 To treeNode.Nodes.Count - 1
            parcourNodes(treeNode.Nodes(i), stringBuilder, depth + 1)
        Next
    End Sub

    Private Sub pasteNode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim parentNode As TreeNode = TreeView1.SelectedNode
        ' Paste before any copy does nothing and logs nothing.
        If copiedNode IsNot Nothing Then
            ' Clone copies the whole subtree, so pasting twice gives two independent subtrees and
            ' the source stays in place.
            Dim clonedNode As TreeNode = copiedNode.Clone()
            parentNode.Nodes.Add(clonedNode)
            addLineToLog("Object '" & copiedNode.Text & "' pasted under '" & parentNode.Text & "'.")
        End If
    End Sub

    Private Sub deleteNode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim nodeToDelete As TreeNode = TreeView1.SelectedNode
        ' Both No and Cancel leave the node in place.
        Dim answer As DialogResult = MessageBox.Show("Are you sure you want to delete the item <" & nodeToDelete.Text & ">?", "Confirm Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

        If answer = Windows.Forms.DialogResult.Yes Then
            nodeToDelete.Remove()
            ' The removed node still has its Text, so it can be logged after Remove.
            addLineToLog("Object " & nodeToDelete.Text & " deleted from Tree.")
        End If
    End Sub


    Private Sub showGraph(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim selectedNode As TreeNode = TreeView1.SelectedNode

        ' Only leaf nodes carry graph codes, so a node with children is rejected.
        If selectedNode.Nodes.Count <> 0 Then
            MsgBox(selectedNode.Text & " is not a valid node. Please select 'result node' type only.")
            Exit Sub
        End If

        ' A leaf without a Tag is silently ignored.
        If selectedNode.Tag Is Nothing = False Then
            ' The code is appended to the shared list, so codes already added are sent too. For
            ' example, after adding A and B, showing C sends [A, B, C] and then empties the list.
            listOfCodes.Add(CStr(selectedNode.Tag))

            RaiseEvent sendGraphCode(listOfCodes)

            listOfCodes.Clear()

            addLineToLog("Object '" & selectedNode.Parent.Text & ", " & selectedNode.Text & "' shown in plot.")
        End If
    End Sub

    Private Sub addGraphToList(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim selectedNode As TreeNode = TreeView1.SelectedNode

        If selectedNode.Nodes.Count <> 0 Then
            MsgBox(selectedNode.Text & " is not a valid node. Please select 'result node' type only.")
            Exit Sub
        End If

        If selectedNode.Tag Is Nothing = False Then
            ' Duplicates are kept, so adding the same leaf twice stores its code twice.
            listOfCodes.Add(CStr(selectedNode.Tag))

            addLineToLog("Object '" & selectedNode.Parent.Text & ", " & selectedNode.Text & "' added to the list.")
        End If
    End Sub

    Private Sub showList(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' An empty list raises no event.
        If listOfCodes.Count = 0 Then
            MsgBox("List is empty")
            Exit Sub
        End If

        sendListToParent()
    End Sub

    Private Sub clearList(ByVal sender As System.Object, ByVal e As System.EventArgs)
        listOfCodes.Clear()
        addLineToLog("List cleared!")
    End Sub

    Private Sub sendListToParent()
        RaiseEvent sendGraphCode(listOfCodes)
        ' Clearing after the raise is what makes each send consume the list.
        listOfCodes.Clear()
        addLineToLog("List sent to plot. !! List has been cleared !!")
    End Sub

    Private Sub saveList(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dlg As New SaveFileDialog

        With dlg
            .AddExtension = True
            .CheckPathExists = True
            .DefaultExt = ".xml"
            .Filter = "Configuration Files (*.xml)|*.xml|All Files (*.*)|*.*"
            .FilterIndex = 0
            .ShowHelp = False
            .Title = "Sauvegarde d'un fichier de configuration"


            If .ShowDialog = Windows.Forms.DialogResult.OK Then

                ' ouverture d'un stream xml
                Dim xml As New System.IO.StreamWriter(.FileName)
                ' The serializer is built from the List(Of String) type, which loadList uses as
                ' well, so saved files read back as the same list.
                Dim serializer As New Xml.Serialization.XmlSerializer(listOfCodes.GetType)

                ' sérialisation de la configuration
                serializer.Serialize(xml, listOfCodes)
                xml.Close()

                addLineToLog("List saved (" & listOfCodes.Count & " elements, file = '" & dlg.FileName & "')")

            End If
        End With
    End Sub

    Private Sub loadList(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dlg As New OpenFileDialog

        With dlg
            .AddExtension = True
            .CheckPathExists = True
            .CheckFileExists = True
            .DefaultExt = ".xml"
            .Filter = "Configuration Files (*.xml)|*.xml|All Files (*.*)|*.*"
            .FilterIndex = 0
            .ShowHelp = False
            .Title = "Ouverture d'un fichier de configuration"

            If .ShowDialog = Windows.Forms.DialogResult.OK Then

                ' Clearing before the read means a file that fails to deserialize leaves the list
                ' empty.
                listOfCodes.Clear()

                ' ouverture d'un stream xml
                Using xml As New System.IO.StreamReader(.FileName)
                    Dim serializer As New Xml.Serialization.XmlSerializer(listOfCodes.GetType)

                    ' désérialisation de la configuration
                    listOfCodes = CType(serializer.Deserialize(xml), List(Of String))
                    xml.Close()
                End Using

                addLineToLog("Plot loaded (" & listOfCodes.Count & " elements, file = '" & dlg.FileName & "')")

                ' A loaded list is sent and cleared right away, so it cannot be extended before
                ' sending.
                sendListToParent()
            End If
        End With
    End Sub


    Private Sub addLineToLog(ByVal newLine As String)
        logList.Add(newLine)
        Dim txtToAdd As New System.Text.StringBuilder

        ' The whole log is rewritten with the newest entry first. With three entries, the lines
        ' read #2, #1, #0.
        For i As Integer = logList.Count - 1 To 0 Step -1
            txtToAdd.AppendLine(" > #" & i & " : " & logList(i))
        Next

        rtbLog.Text = txtToAdd.ToString
    End Sub

    Public Sub New() ' constructeur
        ' AJoutez une initialisation quelconque après l'appel InitializeComponent().
        InitializeComponent()
    End Sub

  
End Class
