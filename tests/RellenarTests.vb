''' <summary>
''' Checks the service's padding helpers. Numbers are padded on the left of their integer part to
''' the given width and rounded to two or three decimals. Strings are padded on the right. A value
''' longer than the width is never cut.
''' </summary>
Public Class RellenarTests

    Private ReadOnly servicio As New SuperSpoolerService.Service1

    <Fact>
    Public Sub RellenarDecimalesRellenaLaParteEnteraYRedondeaADos()
        Assert.Equal(New String(" "c, 12) & D("1234.50"), servicio.RellenarDecimales(16, 1234.5D, " "))
        Assert.Equal(" " & D("-5.00"), servicio.RellenarDecimales(3, -5D, " "))
        Assert.Equal(D("12345.68"), servicio.RellenarDecimales(2, 12345.675D, " "))
        Assert.Equal(D("**0.10"), servicio.RellenarDecimales(3, 0.1D, "*"))
    End Sub

    <Fact>
    Public Sub Rellenar3DecimalesRellenaLaParteEnteraYRedondeaATres()
        Assert.Equal("   " & D("2.500"), servicio.Rellenar3Decimales(4, 2.5D, " "))
        ' A midpoint rounds away from zero: 12345.6785 gives .679, where round-half-to-even would
        ' keep .678.
        Assert.Equal(D("12345.679"), servicio.Rellenar3Decimales(4, 12345.6785D, " "))
    End Sub

    <Fact>
    Public Sub RellenarStringDerRellenaALaDerechaSinCortar()
        Assert.Equal("A123       ", servicio.RellenarStringDer(11, "A123", " "))
        Assert.Equal("DEMASIADO LARGO", servicio.RellenarStringDer(5, "DEMASIADO LARGO", " "))
        Assert.Equal("---", servicio.RellenarStringDer(3, Nothing, "-"))
    End Sub

End Class
