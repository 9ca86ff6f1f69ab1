Imports Xunit

Public Class Reglas
    <Fact>
    Public Sub LasFechasSeEscribenComoLasLeenSqlServerYElServicio()
        Dim fecha As New DateTime(2026, 3, 7, 9, 5, 42)
        Assert.Equal("20260307 09:05", Module1.fecha2sql(fecha))
        Assert.Equal("07/03/2026 09:05", Module1.fecha2ST(fecha))
        Assert.Equal(New DateTime(2026, 3, 7, 9, 5, 0), Module1.s2date("07/03/2026 09:05"))
        Assert.ThrowsAny(Of Exception)(Function() Module1.s2date("07/03/2026"))
    End Sub
End Class
