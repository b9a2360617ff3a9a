Imports System.Reflection

Namespace Util.Menus
    ''' <summary>
    ''' Reads the descriptive attributes of the assembly this class is compiled into and returns
    ''' each one as display text. Every public method follows one pattern: it fetches one attribute
    ''' type through GetAssemblyAttribute (AssemblyVersion through the assembly's name) and returns
    ''' its text. It substitutes a fixed "no value" message when that text is blank, and a message
    ''' naming the attribute type when the attribute is absent. No state is kept, so the methods can
    ''' be called in any order and as often as needed.
    ''' </summary>
    Public Class LeerAssemblyInfo2027

        ''' <summary>
        ''' Nothing to initialise; every method reads the metadata again on each call.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Looks in the assembly that contains this class, which is not necessarily the entry
        ''' executable. It returns Nothing when the attribute isn't applied, and
        ''' Attribute.GetCustomAttribute throws AmbiguousMatchException if more than one of that
        ''' type is applied.
        ''' </summary>
        Private Function GetAssemblyAttribute(Of T As Attribute)() As T
            Return CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), GetType(T)), T)
        End Function

        '********************************************************************************************************
        '********************************************************************************************************
        'RETORNA UN  STRING CON EL TEXTO DEL ATRIBUTO => Reflection.AssemblyFileVersionAttribute
        '(T As Attribute)() As Reflection.AssemblyFileVersionAttribute
        'COMO LA FUNCIÓN ESTA PENSADA PARA RECIBIR OBJETOS DE T USO DIRECTAMENTE => .VERSION 
        '********************************************************************************************************
        '********************************************************************************************************
        Public Function AssemblyTitle() As String
            Dim asemblyAtributoTitulo As String = String.Empty

            ' Reads AssemblyTitleAttribute.Title.
            Dim attributeTitle As AssemblyTitleAttribute = GetAssemblyAttribute(Of AssemblyTitleAttribute)()
            If attributeTitle IsNot Nothing Then
                asemblyAtributoTitulo = attributeTitle.Title
                ' Both fallback messages are non-empty, so callers always get text to display,
                ' never Nothing or an empty string.
                If String.IsNullOrWhiteSpace(asemblyAtributoTitulo) Then
                    asemblyAtributoTitulo = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                asemblyAtributoTitulo = "No existe el atributo [AssemblyTitleAttribute] en [AssemblyInfo]"
            End If

            Return asemblyAtributoTitulo
        End Function

        ''' <summary>
        ''' Same pattern as AssemblyTitle, reading AssemblyDescriptionAttribute.Description.
        ''' </summary>
        Public Function AssemblyDescription() As String
            Dim assemblyAtributoDescripcion As String = String.Empty

            Dim attributoDescripcion As AssemblyDescriptionAttribute = GetAssemblyAttribute(Of AssemblyDescriptionAttribute)()
            If attributoDescripcion IsNot Nothing Then
                assemblyAtributoDescripcion = attributoDescripcion.Description
                ' A description made only of spaces counts as missing, just like an empty one.
                If String.IsNullOrWhiteSpace(assemblyAtributoDescripcion) Then
                    assemblyAtributoDescripcion = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoDescripcion = "No existe el atributo [AssemblyDescriptionAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoDescripcion
        End Function

        ''' <summary>
        ''' Same pattern, reading AssemblyCompanyAttribute.Company.
        ''' </summary>
        Public Function AssemblyCompany() As String
            Dim assemblyAtributoCompany As String = String.Empty

            Dim attributoCompany As AssemblyCompanyAttribute = GetAssemblyAttribute(Of AssemblyCompanyAttribute)()
            If attributoCompany IsNot Nothing Then
                assemblyAtributoCompany = attributoCompany.Company
                If String.IsNullOrWhiteSpace(assemblyAtributoCompany) Then
                    assemblyAtributoCompany = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                ' The absent-attribute message names the attribute type, so whoever reads it can
                ' tell which lookup failed.
                assemblyAtributoCompany = "No existe el atributo [AssemblyCompanyAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoCompany
        End Function

        ''' <summary>
        ''' Same pattern, reading AssemblyProductAttribute.Product.
        ''' </summary>
        Public Function AssemblyProduct() As String
            Dim assemblyAtributoProduct As String = String.Empty

            Dim attributoProduct As AssemblyProductAttribute = GetAssemblyAttribute(Of AssemblyProductAttribute)()
            If attributoProduct IsNot Nothing Then
                assemblyAtributoProduct = attributoProduct.Product
                If String.IsNullOrWhiteSpace(assemblyAtributoProduct) Then
                    assemblyAtributoProduct = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoProduct = "No existe el atributo [AssemblyProductAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoProduct
        End Function

        ''' <summary>
        ''' Returns the attribute text exactly as declared, which is separate from the line
        ''' StatusBarTextoCopyrightCQS builds from the clock.
        ''' </summary>
        Public Function AssemblyCopyright() As String
            Dim assemblyAtributoCopyright As String = String.Empty

            Dim attributeCopyright As AssemblyCopyrightAttribute = GetAssemblyAttribute(Of AssemblyCopyrightAttribute)()
            If attributeCopyright IsNot Nothing Then
                assemblyAtributoCopyright = attributeCopyright.Copyright
                If String.IsNullOrWhiteSpace(assemblyAtributoCopyright) Then
                    assemblyAtributoCopyright = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoCopyright = "No existe el atributo [AssemblyCopyrightAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoCopyright
        End Function

        ''' <summary>
        ''' Same pattern, reading AssemblyTrademarkAttribute.Trademark.
        ''' </summary>
        Public Function AssemblyTrademark() As String
            Dim assemblyAtributoTrademark As String = String.Empty

            Dim attributeTrademark As AssemblyTrademarkAttribute = GetAssemblyAttribute(Of AssemblyTrademarkAttribute)()
            If attributeTrademark IsNot Nothing Then
                assemblyAtributoTrademark = attributeTrademark.Trademark
                If String.IsNullOrWhiteSpace(assemblyAtributoTrademark) Then
                    assemblyAtributoTrademark = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoTrademark = "No existe el atributo [AssemblyTrademarkAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoTrademark
        End Function

        ''' <summary>
        ''' Returns the assembly version as text. The compiler does not keep AssemblyVersionAttribute
        ''' as a custom attribute but writes it into the assembly's name, so it is read from there.
        ''' </summary>
        Public Function AssemblyVersion() As String
            Dim assemblyAtributoVersion As String = String.Empty
            Dim attributoVersion As New AssemblyVersionAttribute(Assembly.GetExecutingAssembly().GetName().Version.ToString())
            If attributoVersion IsNot Nothing Then
                assemblyAtributoVersion = attributoVersion.Version
                If String.IsNullOrWhiteSpace(assemblyAtributoVersion) Then
                    assemblyAtributoVersion = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoVersion = "No existe el atributo [AssemblyVersionAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoVersion
        End Function

        '********************************************************************************************************
        'RETORNA UN  STRING CON EL TEXTO DEL ATRIBUTO => Reflection.AssemblyFileVersionAttribute
        '(T As Attribute)() As Reflection.AssemblyFileVersionAttribute
        '********************************************************************************************************
        Public Function AssemblyFileVersion() As String
            Dim assemblyAtributoFileVersion As String = String.Empty

            Dim attributoFechaCompilacion As AssemblyFileVersionAttribute = GetAssemblyAttribute(Of AssemblyFileVersionAttribute)()
            If attributoFechaCompilacion IsNot Nothing Then
                assemblyAtributoFileVersion = attributoFechaCompilacion.Version
                If String.IsNullOrWhiteSpace(assemblyAtributoFileVersion) Then
                    assemblyAtributoFileVersion = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                End If
            Else
                assemblyAtributoFileVersion = "No existe el atributo [AssemblyFileVersionAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoFileVersion
        End Function

        '********************************************************************************************************
        '********************************************************************************************************
        'RETORNA UN  STRING CON EL TEXTO DEL ATRIBUTO => FechaCompilacionAttribute
        '(T As Attribute)() As FechaCompilacionAttribute
        ' PARA RECIBIR OBJETOS DE T COMPLEJOS QUE HAY QUE PROCESAR
        '********************************************************************************************************
        '********************************************************************************************************
        '2023-09-11T06:30
        Public Function FechaCompilacion() As String
            Dim assemblyAtributoFechaCompilacion As String = String.Empty

            ' FechaCompilacionAttribute carries a Date rather than text, so the test for a missing
            ' value below differs from the other methods.
            Dim attributoFechaCompilacion As FechaCompilacionAttribute = GetAssemblyAttribute(Of FechaCompilacionAttribute)()
            If attributoFechaCompilacion IsNot Nothing Then
                Dim fechaComp As Date = attributoFechaCompilacion.FechaDeCompilacion
                ' A Date equal to New Date, the default of year 1, January 1 at midnight, is
                ' treated as unset and gets the "A)" message.
                If fechaComp = New Date Then
                    assemblyAtributoFechaCompilacion = "A) Valor no disponible. El atributo existe en [AssemblyInfo] pero no tiene valor asignado."
                Else
                    ' Produces fixed-width text that doesn't depend on the culture: the year is
                    ' padded to four digits and the month, day, hour and minute to two, and
                    ' seconds are dropped. A time of 6 hours 5 minutes prints as T06:05.
                    assemblyAtributoFechaCompilacion = $"{fechaComp.Year:0000}-{fechaComp.Month:00}-{fechaComp.Day:00}T{fechaComp.Hour:00}:{fechaComp.Minute:00}"
                End If
            Else
                assemblyAtributoFechaCompilacion = "No existe el atributo [FechaCompilacionAttribute] en [AssemblyInfo]"
            End If

            Return assemblyAtributoFechaCompilacion
        End Function

    End Class
End Namespace
