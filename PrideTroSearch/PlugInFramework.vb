' Loads plugin assemblies at runtime and calls into them by reflection. Container binds to a type
' named PrideTro.Search.Container and forwards storage operations (existence checks, create, copy,
' move, delete, listing and attributes) to one instance of it, looking up each method by name.
' Content does the same for document-format plugins: validation, reading, and find and replace.
' Container keeps the Content descriptors registered through AddContentType, chooses one per type
' string from each Filter list, and falls back to the default. Load must run before any other
' Container member, because it creates the list and sets the type and instance that every
' forwarded call uses. Container also keeps an XML log under application data that maps paths to
' generated ids, which name temp files. Place holds one address with its search options and result
' fields, and uses a Container to classify that address.
Imports System.Reflection
Imports System.Type
Imports System.ComponentModel
Imports System.Text.RegularExpressions

#Region "Container"
''' <summary>
''' Each public operation looks up the plugin method by name with GetMethod on every call. If the
''' plugin overloads a name, GetMethod throws AmbiguousMatchException, which the catching wrappers
''' turn into a failure value.
''' </summary>
Public Class Container
    ''' <summary>
    ''' typContainer and obj are set together by Load, and every forwarded call invokes
    ''' typContainer's methods on obj.
    ''' </summary>
    Private typContainer As Type
    Private lContent As List(Of Content)
    Private obj As Object
    Private strDesc As String = ""
    Private boolIsLoaded As Boolean = False
    ''' <summary>
    ''' Holds the most recently added Content whose IsDefault was True. Load does not reset it.
    ''' </summary>
    Private cDefault As Content

    Private adrHelper As New Address

    Public ReadOnly Property DefaultContentType() As Content
        Get
            Return cDefault
        End Get
    End Property

    ''' <summary>
    ''' Requires Load to have run, since lContent is only created there. If several descriptors are
    ''' default, the last one added wins.
    ''' </summary>
    Public Sub AddContentType(ByRef ct As Content)
        lContent.Add(ct)
        If ct.IsDefault Then cDefault = ct
    End Sub

    ''' <summary>
    ''' The plugin file must define the type PrideTro.Search.Container with a public
    ''' parameterless constructor and a Description property. LoadFrom throws if the file cannot
    ''' be loaded. If the type is missing this returns False, and later wrapper calls either
    ''' fail or throw.
    ''' </summary>
    Public Function Load(ByVal PluginPath As String) As Boolean
        ' The list is recreated on every Load, so content types added before a reload are dropped
        ' and must be added again.
        lContent = New List(Of Content)
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(PluginPath)
        typContainer = asm.GetType("PrideTro.Search.Container")
        If IsNothing(typContainer) Then
            'not a valid container type -- we probably loaded the wrong file
            boolIsLoaded = False
        Else
            obj = Activator.CreateInstance(typContainer)

            Dim prop As PropertyInfo = typContainer.GetProperty("Description")
            strDesc = prop.GetValue(obj, Nothing)
            'success!!!
            boolIsLoaded = True

        End If


        ' False here means typContainer is Nothing, so any later forwarded call throws
        ' NullReferenceException.
        Return boolIsLoaded

    End Function

    ''' <summary>
    ''' There is no Try, so a plugin exception reaches the caller wrapped in
    ''' TargetInvocationException. The Object result is converted to Boolean late-bound.
    ''' </summary>
    Public Function ContainerExists(ByVal Path As String) As Boolean
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContainer.GetMethod("ContainerExists")
        Dim results As Object
        paramList = New Object() {Path}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    Public Function ContentExists(ByVal Path As String) As Boolean
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContainer.GetMethod("ContentExists")
        Dim results As Object
        paramList = New Object() {Path}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    Public ReadOnly Property Description() As String
        Get
            Return strDesc
        End Get
    End Property

    ''' <summary>
    ''' The container check runs first, so a path the plugin reports as both container and content
    ''' is classed as Folder. It costs up to two plugin calls.
    ''' </summary>
    Public Function GetAddressType(ByVal Path As String) As AddressType
        If Me.ContainerExists(Path) Then
            Return AddressType.Folder
        ElseIf Me.ContentExists(Path) Then
            Return AddressType.Document
        Else
            Return AddressType.NotFound
        End If
    End Function

    ''' <summary>
    ''' Compares the type string exactly and case-sensitively against each comma-separated Filter
    ''' entry, without trimming. Descriptors are scanned in the order they were added and the first
    ''' hit wins. With Filter ".txt, .log", the entries are ".txt" and " .log", so ".log" finds no
    ''' match and cDefault is returned, which is Nothing if no default was added.
    ''' </summary>
    Public Function GetContentType(ByVal ContentType As String) As Content
        For Each c As Content In lContent
            Dim f As String() = c.Filter.Split(","c)
            For Each ct As String In f
                If ContentType = ct Then
                    Return c
                End If
            Next ct
        Next
        Return cDefault
    End Function

    ''' <summary>
    ''' Probes write access by creating a child container named pwt in the folder, or in the parent
    ''' folder of a document, testing content creation there, then removing it. A read-only document
    ''' returns False without probing. For NotFound the probe folder stays empty, so the probe path
    ''' is "\pwt".
    ''' </summary>
    Public Function HasWritePermission(ByVal Address As String) As Boolean
        Dim atType As AddressType

        Dim boolResults As Boolean = True
        atType = GetAddressType(Address)

        Dim strTempFolder As String = ""

        If atType = AddressType.Folder Then
            strTempFolder = Address
        ElseIf atType = AddressType.Document Then
            If IsReadOnly(Address) Then Return False
            strTempFolder = adrHelper.GetParentFolder(Address)
        End If

        Try
            If Not CreateContainer(strTempFolder & "\pwt") Then boolResults = False
            ' The result of the DeleteContent call is not checked; only the TestContentCreate
            ' result affects the outcome.
            If TestContentCreate(strTempFolder & "\pwt") Then DeleteContent(strTempFolder & "\pwt") Else boolResults = False

        Catch
            boolResults = False
        End Try

        ' Kept in its own Try so the probe container is removed even when the steps above failed.
        Try
            If Not DeleteContainer(strTempFolder & "\pwt", True) Then boolResults = False
        Catch
            boolResults = False
        End Try

        Return boolResults
    End Function

    ''' <summary>
    ''' CleanUp is the number of ancestor levels to prune after the deletion. Each step cuts the
    ''' path at its last backslash and deletes that ancestor only if GetContainers returns no child
    ''' containers. For "C:\a\b\c" with CleanUp 2, it deletes c, then checks "C:\a\b", then "C:\a".
    ''' The loop does not stop when an ancestor is kept. A path with no backslash makes Substring
    ''' throw. GetContainers failures propagate as "Access was denied.".
    ''' </summary>
    Public Function DeleteFolder(ByVal SubFolder As String, ByVal CleanUp As Integer) As Boolean
        If Me.ContainerExists(SubFolder) Then
            Try
                If Not Me.DeleteContainer(SubFolder, True) Then Return False
            Catch ex As Exception
                Return False
            End Try

            For index = 1 To CleanUp
                SubFolder = SubFolder.Substring(0, SubFolder.LastIndexOf("\"))
                If Me.GetContainers(SubFolder).Length = 0 Then
                    Me.DeleteContainer(SubFolder, True)
                End If
            Next index
        Else
            Return False
        End If
        Return True
    End Function

    Public Function DeleteDocument(ByVal Address As String) As Boolean
        Try
            If Not Me.DeleteContent(Address) Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Both branches pass RemoveProtection True. Any failure, thrown or reported, becomes False.
    ''' </summary>
    Public Function RenameItem(ByVal Address As String, ByVal NewAddress As String, ByVal IsFolder As Boolean) As Boolean
        Try
            If IsFolder Then
                If Not Me.MoveContainer(Address, NewAddress, True) Then Return False
            Else
                If Not Me.MoveContent(Address, NewAddress, True) Then Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the text from the last dot, dot included. For "C:\docs\report.txt" that is ".txt",
    ''' and for "C:\v1.2\readme" it is ".2\readme", because the search is over the whole path.
    ''' </summary>
    Public Function GetExtension(ByVal DocumentPath As String) As String
        Dim i As Integer = DocumentPath.LastIndexOf(".")
        If i > -1 Then
            Return DocumentPath.Substring(i)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' An empty NewPath deletes the source. An existing target is overwritten by copy and the
    ''' source is then deleted, with that delete's result not checked. Otherwise the source is moved
    ''' with RemoveProtection False. A missing source returns False.
    ''' </summary>
    Public Function MoveDocument(ByVal Path As String, ByVal NewPath As String) As Boolean
        Try
            If Not Me.ContentExists(Path) Then
                Return False
            ElseIf NewPath = "" Then
                If Not Me.DeleteContent(Path) Then Return False
            ElseIf Me.ContentExists(NewPath) Then
                If Not Me.CopyContent(Path, NewPath, True) Then Return False
                Me.DeleteContent(Path)
            Else
                If Not Me.MoveContent(Path, NewPath, False) Then Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like the other Boolean wrappers that ignore the plugin's result, True only means Invoke did
    ''' not throw. Any exception, including a missing method, becomes False.
    ''' </summary>
    Public Function CreateContainer(Path As String) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("CreateContainer")
            Dim paramList() As Object = {Path}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function CopyContent(Path As String, NewPath As String, Overwrite As Boolean) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("CopyContent")
            Dim paramList() As Object = {Path, NewPath, Overwrite}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function MoveContainer(Path As String, NewPath As String, RemoveProtection As Boolean) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("MoveContainer")
            Dim paramList() As Object = {Path, NewPath, RemoveProtection}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function MoveContent(Path As String, NewPath As String, RemoveProtection As Boolean) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("MoveContent")
            Dim paramList() As Object = {Path, NewPath, RemoveProtection}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function DeleteContent(ByVal Path As String) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("DeleteContent")
            Dim paramList() As Object = {Path}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function DeleteContainer(ByVal Path As String, ByVal Recursive As Boolean) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("DeleteContainer")
            Dim paramList() As Object = {Path, Recursive}
            objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any failure, including a missing method or a plugin exception, is rethrown as a plain
    ''' Exception with the message "Access was denied.", and the original exception is not kept.
    ''' </summary>
    Public Function GetContainers(ByVal Path As String) As String()
        Dim paramList() As Object
        Try
            Dim objMethod As MethodInfo = typContainer.GetMethod("GetContainers")
            Dim results As Object
            paramList = New Object() {Path}
            results = objMethod.Invoke(obj, paramList)
            Return results
        Catch ex As Exception
            Throw New Exception("Access was denied.")
        End Try

    End Function

    ''' <summary>
    ''' There is no Try, so plugin exceptions propagate, and the Object result is cast to String().
    ''' </summary>
    Public Function GetContents(ByVal Path As String, ByVal Filter As String, ByVal Recurse As Boolean) As String()
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContainer.GetMethod("GetContents")
        Dim results As Object
        paramList = New Object() {Path, Filter, Recurse}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    Public Function GetContentBegin(ByVal Path As String) As System.Byte()
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContainer.GetMethod("GetContentBegin")
        Dim results As Object
        paramList = New Object() {Path}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    ''' <summary>
    ''' Unlike CreateContainer, this returns the plugin's own Boolean result, and False if the call
    ''' throws.
    ''' </summary>
    Public Function TestContentCreate(ByVal FolderPath As String) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("TestContentCreate")
            Dim result As Object
            Dim paramList() As Object = {FolderPath}
            result = objMethod.Invoke(obj, paramList)
            Return result
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failed call returns False, so an address the plugin cannot inspect is treated as not
    ''' read-only.
    ''' </summary>
    Public Function IsReadOnly(ByVal Path As String) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("IsReadOnly")
            Dim result As Object
            Dim paramList() As Object = {Path}
            result = objMethod.Invoke(obj, paramList)
            Return result
        Catch
            Return False
        End Try
    End Function

    Public Function ClearAttributes(ByVal Path As String) As Boolean
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("ClearAttributes")
            Dim result As Object
            Dim paramList() As Object = {Path}
            result = objMethod.Invoke(obj, paramList)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The attributes come back as an untyped object from the plugin, or Nothing if the call fails.
    ''' SetContentAttributes takes the same kind of object.
    ''' </summary>
    Public Function GetContentAttributes(ByVal Path As String) As Object
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("GetContentAttributes")
            Dim result As Object
            Dim paramList() As Object = {Path}
            result = objMethod.Invoke(obj, paramList)
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All exceptions are swallowed, so the caller cannot tell whether the attributes were applied.
    ''' </summary>
    Public Sub SetContentAttributes(ByVal Path As String, ByVal ObjAttrib As Object)
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("SetContentAttributes")
            Dim paramList() As Object = {Path, ObjAttrib}
            objMethod.Invoke(obj, paramList)
        Catch
        End Try
    End Sub

    Public Function GetContainerAttributes(ByVal Path As String) As Object
        Try
            Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("GetContainerAttributes")
            Dim result As Object
            Dim paramList() As Object = {Path}
            result = objMethod.Invoke(obj, paramList)
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike SetContentAttributes, this has no Try, so plugin exceptions reach the caller.
    ''' </summary>
    Public Sub SetContainerAttributes(ByVal Path As String, ByVal ObjAttrib As Object)
        Dim objMethod As System.Reflection.MethodInfo = typContainer.GetMethod("SetContainerAttributes")
        Dim paramList() As Object = {Path, ObjAttrib}
        objMethod.Invoke(obj, paramList)
    End Sub

    ''' <summary>
    ''' Reads through the Content descriptor ct; the container plugin is not involved.
    ''' </summary>
    Public Function GetContent(ByVal Path As String, ByVal ct As Content, ByVal IsValid As Boolean) As String()
        Return ct.GetContent(Path)
    End Function

    ''' <summary>
    ''' Content.IsValid takes Path ByVal, so the caller's Path is not changed here.
    ''' </summary>
    Public Function IsValid(ByRef Path As String, ByVal ct As Content) As Boolean
        Return ct.IsValid(Path)
    End Function

    Public Function ReplaceContent(ByVal Path As String, ByRef Re As Regex, ByRef Content As String(), ByVal MatchCounts As Integer(), ByVal Replacement As String, ContentDescriptor As Content) As Boolean
        Return ContentDescriptor.ReplaceContent(Path, Re, Content, MatchCounts, Replacement)
    End Function

    ''' <summary>
    ''' The Content array is passed to the plugin by reference to the same array object, so the
    ''' caller sees changes to its elements. If the plugin's parameter is ByRef, Invoke writes a
    ''' replaced array only into its own paramList, and that is not copied back to Content.
    ''' </summary>
    Public Function FindContent(ByVal Path As String, ByRef Re As Regex, ByRef Content As String(), ContentDescriptor As Content) As Integer()
        Return ContentDescriptor.FindContent(Path, Re, Content)
    End Function

    ''' <summary>
    ''' Creates the "Placer Temp" folder under the user's application data on first use, so later
    ''' callers can assume it exists.
    ''' </summary>
    Private Function GetTempFolder() As String
        Dim strPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & "Placer Temp"
        If Not IO.Directory.Exists(strPath) Then
            IO.Directory.CreateDirectory(strPath)
        End If
        Return strPath
    End Function

    ''' <summary>
    ''' log.xml maps each source Path to an id, and the temp file is that id plus ".brf" in the temp
    ''' folder. When the log exists, a known Path reuses its id and a new Path gets a new entry
    ''' whatever Create is. Create only matters when there is no log yet; with Create False it
    ''' returns "". Only the name is built here; no .brf file is created.
    ''' </summary>
    Public Function GetTempPath(ByVal Path As String, ByVal Create As Boolean) As String
        Dim strTempFile As String = ""
        Dim strId As String = ""


        Dim strTempFolder As String = GetTempFolder()

        'check for reuse
        Dim x As New System.Xml.XmlDocument
        Dim strLogFile As String = strTempFolder & "\log.xml"
        If IO.File.Exists(strLogFile) Then
            x.Load(strLogFile)
            Dim n As System.Xml.XmlNode = FindLogNode(x, Path)
            If n Is Nothing Then
                strId = NewLogId()
                Dim p As System.Xml.XmlElement = x.CreateElement("Log")
                ' Assumes the document root is Temp with a Logs child, the layout written below.
                ' An empty Log element is appended first and then filled through InnerXml.
                Dim r As System.Xml.XmlNode = x.SelectSingleNode("Temp/Logs").AppendChild(p)

                ' CreateNodeText escapes Path, so characters such as & or < in a path do not break
                ' the InnerXml parse.
                r.InnerXml = CreateNodeText(Path, strId)
                x.Save(strLogFile)
            Else
                strId = n.SelectSingleNode("Id").InnerText
            End If
            strTempFile = strTempFolder & "\" & strId & ".brf"
        Else
            If Create Then
                strId = NewLogId()
                x.LoadXml("<Temp><Logs><Log>" & CreateNodeText(Path, strId) & "</Log></Logs></Temp>")
                x.Save(strLogFile)
                strTempFile = strTempFolder & "\" & strId & ".brf"
            End If
        End If


        Return strTempFile
    End Function

    ''' <summary>
    ''' Compares the unescaped InnerText of each Path node with Path exactly and case-sensitively,
    ''' and returns the first match or Nothing.
    ''' </summary>
    Private Function FindLogNode(ByVal x As System.Xml.XmlDocument, ByVal Path As String) As System.Xml.XmlNode
        For Each n As System.Xml.XmlNode In x.SelectNodes("Temp/Logs/Log")
            Dim p As System.Xml.XmlNode = n.SelectSingleNode("Path")
            If p IsNot Nothing AndAlso p.InnerText = Path Then Return n
        Next
        Return Nothing
    End Function

    Private Function CreateNodeText(ByVal Path As String, ByVal Id As String) As String
        Return "<Id>" & Id & "</Id><Path>" & System.Security.SecurityElement.Escape(Path) & "</Path>"
    End Function

    ''' <summary>
    ''' The id is built from the last two digits of the year, then month, day, hour (0 to 23),
    ''' minute and second, each padded to two digits. A random number from 0 to 98 follows without
    ''' padding, so the suffix is one or two digits.
    ''' </summary>
    Private Function NewLogId() As String
        Return Date.Now.Year.ToString.Substring(2) & _
            TwoDigit(Date.Now.Month.ToString) & _
            TwoDigit(Date.Now.Day.ToString) & _
            TwoDigit(Date.Now.Hour.ToString) & _
            TwoDigit(Date.Now.Minute.ToString) & _
            TwoDigit(Date.Now.Second.ToString) & _
            RandomNumber(0, 99).ToString
    End Function

    ''' <summary>
    ''' Pads only one-character text, so "7" becomes "07" and longer text is returned as is.
    ''' </summary>
    Private Function TwoDigit(ByVal Text As String) As String
        If Text.Length = 1 Then Text = "0" & Text
        Return Text
    End Function

    ''' <summary>
    ''' Random.Next excludes max, so RandomNumber(0, 99) yields 0 to 98.
    ''' </summary>
    Private Function RandomNumber(ByVal min As Integer, ByVal max As Integer) As Integer
        Dim Generator As System.Random = New System.Random()
        Return Generator.Next(min, max)
    End Function

    ''' <summary>
    ''' Removes only the matching Log entry from log.xml; the .brf file named by its id is left in
    ''' place. Nothing happens if there is no log or no match.
    ''' </summary>
    Public Sub RemoveTempLog(ByVal Path As String)
        Dim strTempFolder As String = GetTempFolder()

        Dim strLogFile = strTempFolder & "/log.xml"
        If IO.File.Exists(strLogFile) Then
            Dim x As New System.Xml.XmlDocument
            x.Load(strLogFile)
            Dim n As System.Xml.XmlNode = FindLogNode(x, Path)
            If Not n Is Nothing Then
                n.ParentNode.RemoveChild(n)
                x.Save(strLogFile)
            End If
        End If


    End Sub



End Class
#End Region

#Region "Content"
''' <summary>
''' Wraps a document-type plugin. The plugin type PrideTro.Search.Content must expose IsDefault,
''' Container, Filter and Description. Filter is a comma-separated list read by
''' Container.GetContentType.
''' </summary>
Public Class Content
    ''' <summary>
    ''' Left Nothing when the type is not found, and every method below then throws
    ''' NullReferenceException.
    ''' </summary>
    Private typContent As System.Type
    Public obj As Object
    Private boolIsLoaded As Boolean = False
    Private boolIsDefault As Boolean = False
    Private strFilter As String = ""
    Private strDesc As String = ""
    Private strContainer As String = ""

    ReadOnly Property IsLoaded() As Boolean
        Get
            Return boolIsLoaded
        End Get
    End Property

    ReadOnly Property IsDefault() As Boolean
        Get
            Return boolIsDefault
        End Get
    End Property

    ReadOnly Property Filter() As String
        Get
            Return strFilter
        End Get
    End Property
    ReadOnly Property Description() As String
        Get
            Return strDesc
        End Get
    End Property

    ReadOnly Property Container() As String
        Get
            Return strContainer
        End Get
    End Property

    ''' <summary>
    ''' Reads IsDefault, Container, Filter and Description once and caches them, so later changes
    ''' inside the plugin object are not seen. The constructor leaves IsLoaded False when the type
    ''' is missing instead of throwing. LoadFrom still throws if the file cannot be loaded.
    ''' </summary>
    Public Sub New(ByVal PlugInPath As String)

        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(PlugInPath)
        typContent = asm.GetType("PrideTro.Search.Content")
        If IsNothing(typContent) Then
            'not a valid content type -- we probably loaded the wrong file
            boolIsLoaded = False
        Else
            obj = Activator.CreateInstance(typContent)

            Dim prop As PropertyInfo = typContent.GetProperty("IsDefault")
            boolIsDefault = prop.GetValue(obj, Nothing)

            prop = typContent.GetProperty("Container")
            strContainer = prop.GetValue(obj, Nothing)

            prop = typContent.GetProperty("Filter")
            strFilter = prop.GetValue(obj, Nothing)

            prop = typContent.GetProperty("Description")
            strDesc = prop.GetValue(obj, Nothing)

            boolIsLoaded = True

        End If
    End Sub

    Public Function IsValid(ByVal Path As String) As Boolean
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("IsValid")
        Dim results As Object
        paramList = New Object() {Path}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    ''' <summary>
    ''' Invokes the plugin method named ConvertFormat, not FormatContent, with the source path and a
    ''' temp path, and returns its result untyped.
    ''' </summary>
    Public Function FormatContent(ByVal Path As String, ByVal TempPath As String) As Object
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("ConvertFormat")
        Dim results As Object
        paramList = New Object() {Path, TempPath}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    ''' <summary>
    ''' InvalidFormat is passed through to the plugin untouched, and the plugin's result is
    ''' converted to Boolean.
    ''' </summary>
    Public Function RestoreFormat(ByVal Path As String, ByVal InvalidFormat As Object) As Boolean
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("RestoreFormat")
        Dim results As Object
        paramList = New Object() {Path, InvalidFormat}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    Public Function GetContent(ByVal Path As String) As String()
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("GetContent")
        Dim results As Object
        paramList = New Object() {Path}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    ''' <summary>
    ''' There is no Try, so plugin exceptions propagate. The Integer() result is cast from the
    ''' plugin's return value as is.
    ''' </summary>
    Public Function FindContent(ByVal Path As String, ByRef Re As Regex, ByRef Content As String()) As Integer()
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("FindContent")
        Dim results As Object
        paramList = New Object() {Path, Re, Content}
        results = objMethod.Invoke(obj, paramList)
        Return results
    End Function

    ''' <summary>
    ''' Forwards the same Regex and lines as FindContent, plus the Integer() counts and the
    ''' replacement text. The same by-reference notes as FindContent apply to Content.
    ''' </summary>
    Public Function ReplaceContent(ByVal Path As String, ByRef Re As Regex, ByRef Content As String(), ByVal MatchCounts As Integer(), ByVal Replacement As String) As Boolean
        Dim paramList() As Object
        Dim objMethod As MethodInfo = typContent.GetMethod("ReplaceContent")
        Dim results As Object
        paramList = New Object() {Path, Re, Content, MatchCounts, Replacement}
        results = objMethod.Invoke(obj, paramList)

        Return results
    End Function

End Class
#End Region

#Region "Place"
''' <summary>
''' Holds one search location with its options and the result fields filled in after processing. The
''' Container it receives is used only to classify the address.
''' </summary>
Public Class Place
    Private xContainerType As Container
    Private strAddress As String
    Private boolRecurse As Boolean
    ''' <summary>
    ''' Set equal to Address in the constructor, so it keeps the starting value if Address is
    ''' changed later.
    ''' </summary>
    Private strOriginalAddress As String
    Private strResultAddress As String
    Private strResultMessage As String
    Private intCount As Long
    Private intErrorCount As Long
    Private strSummary As String

    Public ReadOnly Property ContainerType() As Container
        Get
            Return xContainerType
        End Get
    End Property

    Public Property Address() As String
        Get
            Return strAddress
        End Get
        Set(ByVal value As String)
            strAddress = value
        End Set
    End Property

    Public Property Recurse() As Boolean
        Get
            Return boolRecurse
        End Get
        Set(ByVal value As Boolean)
            boolRecurse = value
        End Set
    End Property

    Public Property OriginalAddress() As String
        Get
            Return strOriginalAddress
        End Get
        Set(ByVal value As String)
            strOriginalAddress = value
        End Set
    End Property

    Public Property ResultAddress() As String
        Get
            Return strResultAddress
        End Get
        Set(ByVal value As String)
            strResultAddress = value
        End Set
    End Property

    Public Property ResultMessage() As String
        Get
            Return strResultMessage
        End Get
        Set(ByVal value As String)
            strResultMessage = value
        End Set
    End Property

    Public Property ResultCount() As Long
        Get
            Return intCount
        End Get
        Set(ByVal value As Long)
            intCount = value
        End Set
    End Property

    Public Property ErrorCount() As Long
        Get
            Return intErrorCount
        End Get
        Set(ByVal value As Long)
            intErrorCount = value
        End Set
    End Property

    Public Property Summary() As String
        Get
            Return strSummary
        End Get
        Set(ByVal value As String)
            strSummary = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed through the plugin on every read, which takes up to two calls, so it reflects the
    ''' current Address rather than the value at construction.
    ''' </summary>
    Public ReadOnly Property AddressType() As AddressType
        Get
            Return xContainerType.GetAddressType(strAddress)
        End Get
    End Property

    ''' <summary>
    ''' ContainerType should already be loaded, because AddressType forwards to it with no check.
    ''' </summary>
    Public Sub New(ByVal Address As String, ByVal Recurse As Boolean, ByVal ContainerType As Container)
        strAddress = Address
        strOriginalAddress = Address
        boolRecurse = Recurse
        xContainerType = ContainerType
    End Sub
End Class
#End Region
