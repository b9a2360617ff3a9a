Imports H_DireccionIP.Util.Menus
Imports Xunit

Public Class PruebasMenus

    <Fact>
    Public Sub TextoCopyrightConElAñoActual()
        Using copyright As New StatusBarTextoCopyrightCQS()
            copyright.Execute()
            Assert.EndsWith(Date.Now.Year.ToString("0000"), copyright.GetTextoCopyright)
        End Using
    End Sub

    <Fact>
    Public Sub TituloYVersionDelPrograma()
        ' The version is read from the assembly that defines GetVersionInfo2027, so the
        ' expectations follow whatever version the build stamps.
        Dim version As Version = GetType(GetVersionInfo2027).Assembly.GetName().Version
        Using info = GetVersionInfo2027.Create("Dirección IP")
            Assert.Equal("Dirección IP", info.TituloVentana)
            Assert.Equal($"Versión: {version.Major}.{version.Minor}", info.VersionDosCifras)
            ' MinorRevision is the low 16 bits of Revision.
            Assert.Equal($"Versión: {version.Major}.{version.Minor}.{version.Build}.{version.MinorRevision}", info.VersionCuatroCifras)
            ' Only the prefix is checked; the text after the second " - " is not asserted.
            Assert.StartsWith($"Dirección IP - Versión: {version.Major}.{version.Minor} - ", info.GetNombreVersionFechaCompilacion)
        End Using
        Assert.Equal(version.ToString(), (New LeerAssemblyInfo2027).AssemblyVersion())
        ' Without a title, the window title is the entry assembly's name.
        Using info = GetVersionInfo2027.CreateNew()
            Assert.Equal(info.NombreEnsamblado, info.TituloVentana)
        End Using
    End Sub

End Class
