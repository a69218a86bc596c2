Public Class DorveVexTests

    <Fact>
    Public Sub RefusesToStartWithoutArguments()
        Dim exe = Install("005_DorveVex/src", "DorveVex.exe")
        Assert.Equal(255, RunExe(exe, ""))
        Assert.Contains("Impossibile avviare TO.M.M.YS. Pay.", File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "DorveVex.log")))
    End Sub

End Class
