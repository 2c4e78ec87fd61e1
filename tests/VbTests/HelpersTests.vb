Imports Funcion

Public Class HelpersTests
    ''' <summary>
    ''' Instance holding the non-shared helpers; NumeroaLetras and AllTrim are called through the
    ''' type instead, so they need no instance.
    ''' </summary>
    Dim f As New Funcion.Funcion

    <Fact>
    Public Sub TextAndNumberHelpers()
        Assert.Equal("UN MIL DOSCIENTOS TREINTA Y CUATRO CON 50/100", Funcion.Funcion.NumeroaLetras(1234.5D).Trim)
        Assert.Equal("DOS MIL MILLONES QUINIENTOS MIL", Funcion.Funcion.NumeroaLetras(2000500000D).Trim)
        Assert.Equal("abc", Funcion.Funcion.AllTrim("  abc "))
        ' Ajuste at 0 decimals turns 2.5 into 3, so halves round up here; at 2 decimals 2.5 is
        ' unchanged.
        Assert.Equal({3D, 2.5D}, {f.Ajuste(2.5D, 0), f.Ajuste(2.5D, 2)})
        ' 0.5678 at 2 places gives 56 rather than 57, so the extra digits are dropped, with a dot
        ' for thousands and a comma for decimals.
        Assert.Equal("1.234,56", f.AjusteDecimalesString(1234.5678D, 2))
        ' The 44-character input comes back as 4-character blocks, each followed by a space; the
        ' 3-character input gives an empty string.
        Assert.Equal("0101 0202 ", f.cdcpartir("0101020203030404050506060707080809091010111"& "1").Substring(0, 10))
        Assert.Equal("", f.cdcpartir("123"))
        Assert.True(f.IsValidEmail("ventas@empresa.com.py"))
        Assert.False(f.IsValidEmail(""))
        Assert.False(f.IsValidEmail("ventas@empresa"))
        Assert.Equal({10, 20, 30}, {f.ColorRed("10, 20, 30"), f.ColorGreen("10, 20, 30"), f.ColorBlue("10, 20, 30")})
        Dim iva As New DataTable
        ' Index 4 is the fifth column.
        Assert.Equal("Impuesto", f.MakeTableMIVA(iva).Columns(4).ColumnName)
    End Sub

    <Fact>
    Public Sub Paths()
        Dim s As New Sistema
        Dim carpeta = IO.Path.GetDirectoryName(GetType(HelpersTests).Assembly.Location)
        Assert.Equal(carpeta, s.AppPath)
        Assert.Equal(carpeta & "\", s.AppPath(True))
        ' Under the test runner, the executable and library paths resolve to the test assembly's
        ' folder.
        Assert.Equal("VbTests.dll", s.AppExeName)
        Assert.Equal(carpeta, s.DLLPath)
        Assert.Equal("Funcion.dll", s.DLLName)
        Assert.Equal(IO.Path.Combine(carpeta, "Funcion.dll"), s.DLLName(True))
    End Sub
End Class
