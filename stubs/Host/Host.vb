' Stand-in for the host desktop program: an MDI window that lists the menu nodes of the library
' and hands the chosen one to the library, as the host does through PeopleLibrary.Common.IPeople.
Public Class frmHost
    Inherits Form

    Private ReadOnly MenuTree As New TreeView With {.Dock = DockStyle.Left, .ImageList = New ImageList}

    Public Sub New()
        Text = "Host"
        IsMdiContainer = True
        For Each N As PeopleLibrary.Common.TreeNode In New ClientLibrary.LibraryManager().GetMenuItemList()
            MenuTree.ImageList.Images.Add(N.Value, N.Image)
            MenuTree.Nodes.Add(N.Value, N.Text, N.Value, N.Value).Tag = N
        Next
        AddHandler MenuTree.NodeMouseDoubleClick, Sub(s, e) CType(e.Node.Tag, PeopleLibrary.Common.TreeNode).LibraryMng.MenuItemClick(e.Node.Name, Me)
        Controls.Add(MenuTree)
    End Sub

    Public Shared Sub Main()
        Application.Run(New frmHost)
    End Sub
End Class
