''' <summary>
''' Tests that CScript cuts "//" comments from config lines while keeping "://" in URLs, splits a
''' line into name and value, and checks a line's leading part, and that CShard reads one shard's
''' config sections from a Sandbox into its properties.
''' </summary>
Public Class ScriptTests
    <Fact>
    Public Sub CommentsAreCutButUrlsKept()
        Assert.Equal("NAME=x ", CScript.RemoveComments("NAME=x // nom"))
        Assert.Equal("PATCHURL=http://127.0.0.1/p", CScript.RemoveComments("PATCHURL=http://127.0.0.1/p"))
        ' A line that starts with "//" is cut whole, even though a URL follows.
        Assert.Equal("", CScript.RemoveComments("//http://127.0.0.1/p"))
    End Sub

    <Fact>
    Public Sub GetPropertySplitsAtTheFirstSpaceOrEquals()
        Dim Prop As CScript.CProperty = CScript.GetProperty("Name=Shard A")
        Assert.Equal({"Name", "Shard A"}, {Prop.Name, Prop.Value})
        Prop = CScript.GetProperty("a.b = 5")
        ' The split happens at the first space, so the value keeps "= 5".
        Assert.Equal({"a.b", "= 5"}, {Prop.Name, Prop.Value})
        Assert.True(CScript.FirstPartIs("[patch 1]", "["))
        ' This differs from the line's start only by letter case, yet gives false.
        Assert.False(CScript.FirstPartIs("[patch 1]", "[PATCH"))
    End Sub

    <Fact>
    Public Sub ShardCfgSectionsAreRead()
        Using Box As New Sandbox
            Box.AddShard("ShardA", String.Join(vbCrLf,
                "[SHARD]", "NAME=Shard A // nom", "LOGIN=127.0.0.1,2600", "CLIENT=game.exe", "PATCHURL=http://127.0.0.1:1/p",
                "SERIAL=serial", "PICTURE=logo.png", "WEBSITE=www.example.org", "HTMLPATCHURL=http://127.0.0.1:1/notes", "PATCHVERDATA=True",
                "[INTERNAL]", "VERSION=4", "[UO.CFG]", "WindowMode=on // fenêtre", "; ligne", "Plain"))

            ' Single fails the test unless exactly one shard is found.
            Dim Shard As CShard = CShard.GetShards().Single()

            Assert.Equal({"Shard A", "127.0.0.1,2600", "game.exe", "http://127.0.0.1:1/p", "serial", "logo.png", "www.example.org", "http://127.0.0.1:1/notes"},
                         {Shard.Name, Shard.Login, Shard.Client, Shard.PatchUrl, Shard.Serial, Shard.Picture, Shard.WebSite, Shard.HtmlPatchUrl})
            Assert.True(Shard.PatchVerdata)
            Assert.Equal(4, Shard.Version)
            ' The UO.CFG comment is stripped and the ";" line is kept, but "Plain", which has no
            ' "=", is not among the items.
            Assert.Equal({"WindowMode=on", "; ligne"}, Shard.UoCfgItems)
        End Using
    End Sub
End Class
