<Collection("Servidor")>
Public Class TaulesTests

    <Fact>
    Public Sub GetListTornaElsSexesDelScript()
        Dim taula = New FensaDex.TbSexe("", "").GetList()
        Assert.Equal({"Dona", "Home", "Indeterminat"}, taula.Rows.Cast(Of DataRow).Select(Function(f) CStr(f("descripcio"))))
    End Sub

End Class
