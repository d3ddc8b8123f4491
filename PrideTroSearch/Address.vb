''' <summary>
''' Path helpers for the engine and the window program. Both "\" and "/" count as separators,
''' since Mono lists the folders of "\tmp\p" as "\tmp\p/sub".
''' </summary>
Public Class Address
    Private achrSlashes() As Char = {"\"c, "/"c}

    ''' <summary>
    ''' The folder of the running program, where PlugIns, RegEx.xml and Result.xsl lie, without a
    ''' trailing separator.
    ''' </summary>
    Public ReadOnly Property BaseAddress() As String
        Get
            Return RightTrimSlash(AppDomain.CurrentDomain.BaseDirectory)
        End Get
    End Property

    ''' <summary>
    ''' The last part of a path: "C:\a\b.txt" gives "b.txt", or "b" without the extension.
    ''' </summary>
    Public Function GetName(ByVal Path As String, ByVal WithExtension As Boolean) As String
        Dim strName As String = Path.Substring(Path.LastIndexOfAny(achrSlashes) + 1)
        If Not WithExtension And strName.LastIndexOf(".") > -1 Then
            strName = strName.Substring(0, strName.LastIndexOf("."))
        End If
        Return strName
    End Function

    ''' <summary>
    ''' Everything before the last separator: "C:\a\b.txt" gives "C:\a".
    ''' </summary>
    Public Function GetParentFolder(ByVal Path As String) As String
        Dim intSlash As Integer = Path.LastIndexOfAny(achrSlashes)
        If intSlash = -1 Then Return ""
        Return Path.Substring(0, intSlash)
    End Function

    Public Function RightTrimSlash(ByVal Path As String) As String
        Return Path.TrimEnd(achrSlashes)
    End Function

    Public Function TrimSlash(ByVal Path As String) As String
        Return Path.Trim(achrSlashes)
    End Function
End Class
