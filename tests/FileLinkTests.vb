Imports System.IO

Public Class FileLinkTests
    <Fact> Public Sub FileLinkOfANodeKeepsItsPathRelativeToTheProjectRoot()
        NewProject()
        ' A link not yet set has no relative path and no name.
        Dim blank As New TORTERIOFileLink
        Assert.Null(blank.LinkRel)
        Assert.Equal("", blank.FileNameExtLess)
        Dim node As New TORTERIOGraphNode
        Dim link As TORTERIOFileLink = NewLink("docs/Plan A.pdf")
        node.AddFileLink(link)
        Assert.Same(link, node.GetFileLink("plan a.PDF"))
        Assert.True(link.IsValid)
        Assert.Equal("docs\Plan A.pdf", link.LinkRel)

        ' The link may move to another folder but not to another file.
        Dim moved As String = (Root & "/alt/Plan A.pdf").Replace("/", "\")
        Dim msg As String = Nothing
        WithDialogs(Sub() link.Link = moved.Replace("Plan A", "Plan B"), Sub(f)
                                                                              msg = f.Text
                                                                              Accept(f)
                                                                          End Sub)
        Assert.NotNull(msg)
        link.Link = moved
        Assert.Equal(moved, link.Link)

        ' With the project root moved elsewhere the relative link stored by the setter stays.
        XMLProject.ActiveProject.RootDWF = "\elsewhere\Plan.dwf"
        Assert.Equal("alt\Plan A.pdf", link.LinkRel)
    End Sub

    <Fact> Public Sub AutoLinkDirLinksTheFilesOfAFolder()
        NewProject()
        NewLink("auto/a.txt")
        NewLink("auto/b.pdf")
        NewLink("auto/deeper/c.txt")
        Dim node As New TORTERIOGraphNode
        node.AutoLinkDir = (Root & "/auto").Replace("/", "\")
        ' Only the files directly in the folder, each once.
        node.UpdateAutoLinks()
        Assert.Equal({"a.txt", "b.pdf"}, node.FileLinks.Cast(Of TORTERIOFileLink).Select(Function(l) l.FileName).OrderBy(Function(n) n).ToArray())
        node.AutoLinkDir = (Root & "/missing").Replace("/", "\")
        Assert.Equal(2, node.FileLinks.Count)
    End Sub

    <Fact> Public Sub OpenLinkHandsTheFileToTheShell()
        NewProject()
        Dim marker As String = Path.Combine(Root, "opened")
        ' An executable script is started directly by the shell; it only writes the marker file.
        Dim link As TORTERIOFileLink = NewLink("tools/open.sh", "#!/bin/sh" & vbLf & "echo ok > '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(Root, "tools/open.sh") & """").WaitForExit()
        link.OpenLink()
        Pump(Function() File.Exists(marker))
        Assert.True(File.Exists(marker))

        ' A link to a missing file starts nothing.
        File.Delete(Path.Combine(Root, "tools/open.sh"))
        link.OpenLink()
    End Sub
End Class
