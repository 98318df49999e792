' Small working replacement for AMS.Profile.Ini, the reader of addin.ini; hands on to ini-parser-netstandard.

Namespace AMS.Profile

    Public Class Ini
        ' Nothing when the file does not exist.
        Private ReadOnly data As IniData

        Public Sub New(ByVal fileName As String)
            If Not System.IO.File.Exists(fileName) Then Return
            Dim parser As New FileIniDataParser
            ' Windows reads ini sections and keys without regard to case.
            parser.Parser.Configuration.CaseInsensitive = True
            data = parser.ReadFile(fileName)
        End Sub

        ' The value, or Nothing when the file, section or entry is missing.
        Public Function GetValue(ByVal section As String, ByVal entry As String) As Object
            If data Is Nothing OrElse Not data.Sections.ContainsSection(section) Then Return Nothing
            Return data(section)(entry)
        End Function

        Public Function GetValue(ByVal section As String, ByVal entry As String, ByVal defaultValue As String) As String
            Dim value As Object = GetValue(section, entry)
            Return If(value Is Nothing, defaultValue, CStr(value))
        End Function

        Public Function GetValue(ByVal section As String, ByVal entry As String, ByVal defaultValue As Integer) As Integer
            Dim value As Object = GetValue(section, entry)
            Return If(value Is Nothing, defaultValue, CInt(value))
        End Function

        ' Nothing when the file does not exist.
        Public Function GetSectionNames() As String()
            If data Is Nothing Then Return Nothing
            Return data.Sections.Select(Function(s) s.SectionName).ToArray()
        End Function
    End Class

End Namespace
