' Adapts a Word Interop document to the TextDocument base, tracking areas as bookmarks whose names
' carry type, area id and document id. CreateDocument first connects a fixed VSTO add-in. Failing
' that, it registers one under HKCU when a manifest is found and Word's version number exceeds 11,
' and otherwise it falls back to a COM add-in; the add-in's object then builds the document.
' Initialize turns metadata into bookmarks, scans them into areaCollection and restores attributes
' from SET or add-in fields and from memory data. Surrounding queries read the m_oAllAreas
' snapshot that GetAreasFromRange fills, so it must run before the Internal* helpers.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime
Imports TalleRia.InterActive.Editor.TextInterface
Imports TalleRia.InterActive.Editor.Internal
Imports System.IO
Imports TalleRia.InterActive.Internal
Imports System.Xml.Serialization


<System.Runtime.InteropServices.Guid("B55AA0E6-EF20-4BFB-9550-6051D317C0D6"), ProgId("SmIaWordDocument.WordDocument")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Partial Public Class WordDocument

    Inherits TextDocument

    ''' <summary>
    ''' Created on the first call to GetFactory and reused afterwards; the factory builds the
    ''' WordArea objects used by OnAreaNotInAreaCollection and InternalCreateAreaFromSelection.
    ''' </summary>
    Private mFactory As WordFactory
    ''' <summary>
    ''' Nesting depth of BeginChanging/EndChanging pairs; Word's screen updating is off while it
    ''' is above zero and is switched back on when EndChanging brings it to zero or below.
    ''' </summary>
    Private mChangingCounter As Integer
    ''' <summary>
    ''' Set by Initialize from the object passed in and used throughout the class; Dispose
    ''' releases its wrapper until the count reaches zero and sets it to Nothing, after which
    ''' members that touch the document cannot work.
    ''' </summary>
    Private mWordDoc As Microsoft.Office.Interop.Word.Document
    ''' <summary>
    ''' Selection snapshot created in the constructor without storing, so it holds a position
    ''' only after StoreSelection; RestoreSelection and HasSelectionChanged work against
    ''' whatever was stored last.
    ''' </summary>
    Private m_oStoredSelection As InternalWordSelection
    ''' <summary>
    ''' True while Init runs and reset in its Finally block; while set,
    ''' OnAreaNotInAreaCollection returns newly found areas as they are, instead of deleting
    ''' dictation bookmarks or re-synchronizing ids.
    ''' </summary>
    Private m_bInitializing As Boolean
    ''' <summary>
    ''' Has the same effect on OnAreaNotInAreaCollection as m_bInitializing, but callers switch
    ''' it through the AvoidSynchronisationOfNewAreas property rather than Init setting it.
    ''' </summary>
    Private m_bAvoidSynchronisationOfNewAreas As Boolean
    ''' <summary>
    ''' Area attributes that DeserializeDocumentData reads from a saved document;
    ''' CheckForAreaAttributes applies them by bookmark name, and both Init (after its scan) and
    ''' SynchronizeAreaBookmarks set this back to Nothing, so they are applied once.
    ''' </summary>
    Private m_areaAttributesGotFromMemory As AreaAttribute()
    ''' <summary>
    ''' Filled by GetInsertParagraphBehavior from the current user's registry and exposed
    ''' read-only through CallInsertParagraph; it stays True when the registry key cannot be
    ''' opened.
    ''' </summary>
    Private m_bCallInsertParagraph As Boolean

    ''' <summary>
    ''' Maps an area id to a HiddenArea holding the content saved by HideArea; ShowArea writes
    ''' that content back and removes the entry, so an id is present at most once.
    ''' </summary>
    Private m_oHiddenAreas As New System.Collections.Hashtable

    ' All existing areas in order of appearance
    Private m_oAllAreas As New ArrayList

    ''' <summary>
    ''' Native entry point in SmIaTextInterfaceProxy.dll; CreateFactory hands it a fully
    ''' initialized WordDocument and returns the ITextDocument it gives back, not the object
    ''' itself.
    ''' </summary>
    Public Declare Function OpenTIProxy Lib "SmIaTextInterfaceProxy.dll" (ByVal textDocument As WordDocument) As TalleRia.InterActive.Editor.TextInterface.ITextDocument

#Region "Win API-Functions"
    'Ermittelt das Fenster, das in die Zwischenablage schreiben möchte
    Public Declare Auto Function GetOpenClipboardWindow Lib "user32" () As IntPtr

    'Ermittelt zu einem bekannten Fenster-Handle den zugehörigen Prozess
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
#End Region

    Private Shared m_bAddinInitialized As Boolean = False

    ''' <summary>
    ''' Each instance adds its own AssemblyResolve handler to the current AppDomain before
    ''' anything else runs, then creates the stored selection without recording a position.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AddHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
        m_oStoredSelection = CType(Me.GetTextSelection(False), InternalWordSelection)
    End Sub

    ''' <summary>
    ''' Answers a failed assembly load by scanning the assemblies already loaded in the
    ''' AppDomain for one whose FullName equals the requested name exactly. A request by a
    ''' simple name without version does not match a loaded full name, and returning Nothing
    ''' tells the runtime that resolution failed.
    ''' </summary>
    Public Function ResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        ' find already loaded assembly by name and return it:
        Dim oAssembly As System.Reflection.Assembly
        For Each oAssembly In AppDomain.CurrentDomain.GetAssemblies()
            If oAssembly.FullName = args.Name Then
                Return oAssembly
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ITextDocument for a Word document by asking an add-in to build it. It first
    ''' tries to connect the VSTO add-in with the fixed name; if that lookup throws,
    ''' InitAddinIfNeeded may register and connect one; if no add-in results,
    ''' CreateDocumentInCOMAddin uses a COM add-in instead. Errors are logged and rethrown, and
    ''' the log scope is disposed in Finally.
    ''' </summary>
    Public Shared Function CreateDocument(ByVal aWordDoc As Object, ByVal metadata As Object, ByVal addinName As String) As TalleRia.InterActive.Editor.TextInterface.ITextDocument
        'Log analog einhängen
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "CreateDocument")
        Try
            Dim oWordDoc As Microsoft.Office.Interop.Word.Document = CType(aWordDoc, Microsoft.Office.Interop.Word.Document)

            Dim addin As Microsoft.Office.Core.COMAddIn = Nothing
            Dim vstoAddinName As String = "TalleRia.InterActive.VSTOAddin"
            Dim addinObject As Object = Nothing
            Dim bIsVsto As Boolean = False

            Try
                ' aWordDoc is typed Object, so Application and COMAddIns are resolved
                ' late-bound; COMAddIns.Item throws when no add-in with that name is
                ' registered, which sends control to the Catch below.
                addin = CType(aWordDoc.Application.COMAddIns.Item(WordHelper.ToObj(vstoAddinName)), Microsoft.Office.Core.COMAddIn)
                addin.Connect = True
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "VSTO Addin loaded: " & vstoAddinName, SmIaErrorLevel.Info)
            Catch ex As Exception
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "No VSTO Addin initialized from Integration yet.", SmIaErrorLevel.Info)
                ' InitAddinIfNeeded returns Nothing in non-isolated mode or when the
                ' registered add-in cannot be found or connected, which makes the next check
                ' take the COM add-in path.
                addin = InitAddinIfNeeded(oWordDoc, metadata, addinName)
            End Try

            'ordinary com 
            If addin Is Nothing Then
                Return CreateDocumentInCOMAddin(aWordDoc, metadata, addinName)
            End If

            'delegate to com addin
            bIsVsto = True

            ' The add-in's Object is its automation object; NewDocument is called on it
            ' late-bound with the document, the metadata and True to mark the VSTO path.
            addinObject = addin.Object
            If addinObject Is Nothing Then
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Cannot access addin object", SmIaErrorLevel.Error)
                Return Nothing
            Else
                'Proxy nach aussen geben!!!
                Dim ret As Editor.TextInterface.ITextDocument = addinObject.NewDocument(aWordDoc, metadata, bIsVsto)
                ' Releases the add-in wrapper obtained from COMAddIns.Item once the document
                ' exists; the returned document object itself is handed to the caller
                ' unreleased.
                If System.Runtime.InteropServices.Marshal.IsComObject(addin) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(addin)
                Return ret
            End If
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", ex.ToString, SmIaErrorLevel.Error)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Decides whether the VSTO add-in can be used and prepares it. A non-empty manifest path
    ''' from WordHelper.ManifestLookup marks isolated mode. Only when the mode is isolated and
    ''' Word's version number is above 11 is the add-in registered under HKCU, added to the VSTO
    ''' inclusion list and picked up by COMAddIns.Update. It is then connected, and its Init
    ''' receives the manifest path, the isolation flag and the log file path. Nothing is
    ''' returned wherever the caller should fall back to the COM add-in.
    ''' </summary>
    Private Shared Function InitAddinIfNeeded(ByVal aWordDoc As Microsoft.Office.Interop.Word.Document, ByVal metadata As Object, ByVal addinName As String) As Microsoft.Office.Core.COMAddIn
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InitAddinIfNeeded")
        Dim aCOMAddin As Microsoft.Office.Core.COMAddIn = Nothing

        Try
            Dim isIsolated As Boolean = False
            Dim manifestPath As String = Nothing
            Dim manifestName As String = Nothing
            Dim addinObject As Object = Nothing

            manifestPath = WordHelper.ManifestLookup()

            If Not String.IsNullOrEmpty(manifestPath) Then
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Client found: " & manifestPath, SmIaErrorLevel.Info)
                isIsolated = True
            End If

            Dim sVersion As String = aWordDoc.Application.Version ' 11.0 = Word 2003 12.0 = Word 2007
            ' The version string is turned into a number by WordHelper.ConvertStringToNumber;
            ' the branch below needs that number to be greater than 11 and a manifest path to
            ' be present.
            Dim intversion As Integer = WordHelper.ConvertStringToNumber(sVersion)

            SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Word Version: " & sVersion & " (num: " & intversion.ToString() & ")", SmIaErrorLevel.Info)
            If (intversion > 11) And isIsolated Then
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Isolated Mode. Use VSTO Addin", SmIaErrorLevel.Info)
                ' Turns the manifest folder into a single registry key name by replacing
                ' backslashes with underscores, e.g. C:\Apps\Client becomes C:_Apps_Client;
                ' UnregisterAddinHKCU derives the name the same way, so the two stay matched.
                manifestName = manifestPath.Replace("\", "_")

                RegisterAddInHKCU(manifestPath, manifestName)
                AddSecurityEntry(manifestPath)
                ' Makes Word re-read the add-in registrations so that COMAddIns.Item below can
                ' find the key RegisterAddInHKCU has just written.
                aWordDoc.Application.COMAddIns.Update()
            Else
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Non Isolated Mode. Use COM Addin", SmIaErrorLevel.Info)
                Return Nothing
            End If

            ' A caller that passes no add-in name gets the key name derived from the manifest
            ' path, which is the name RegisterAddInHKCU registered.
            If (addinName Is Nothing) Then
                addinName = manifestName
            End If

            Try
                ' An add-in that cannot be found or connected is logged and reported as
                ' Nothing rather than thrown, so CreateDocument falls back to the COM add-in.
                aCOMAddin = CType(aWordDoc.Application.COMAddIns.Item(WordHelper.ToObj(addinName)), Microsoft.Office.Core.COMAddIn)
                aCOMAddin.Connect = True
            Catch ex As Exception
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Couldn't find VSTO addin: " & addinName & "; " & ex.ToString(), SmIaErrorLevel.Error)
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Trying to use COM Addin instead.", SmIaErrorLevel.Info)
                Return Nothing
            End Try


            addinObject = aCOMAddin.Object
            If addinObject Is Nothing Then
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Cannot access addin object", SmIaErrorLevel.Error)
                Return Nothing
            Else
                Dim logpath As String = TalleRia.InterActive.Internal.SmIaTrace.GetLogFilePath()
                Try
                    ' Late-bound Init on the add-in object; a failure here is only logged, so
                    ' the connected add-in is still returned and used by the caller.
                    addinObject.Init(manifestPath, isIsolated, logpath)
                Catch ex As Exception
                    SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "Error in Init addin: " & ex.ToString(), SmIaErrorLevel.Error)
                End Try
            End If

        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "InitAddinIfNeeded", ex.ToString, SmIaErrorLevel.Error)
            Throw
        Finally
            oLog.Dispose()
        End Try
        Return aCOMAddin
    End Function

    ''' <summary>
    ''' Entry point the add-in uses to build the document. It configures logging from
    ''' assemblyPath, creates a WordDocument and initializes it with the Word document and
    ''' metadata, then returns the proxy produced by OpenTIProxy.
    ''' </summary>
    Public Shared Function CreateFactory(ByVal aWordDoc As Object, ByVal metadata As Object, ByVal assemblyPath As String, ByVal bIsolated As Boolean) As Object

        Dim oLog As SmIaWordDocumentLog = Nothing
        Try
            ' Must run before the SmIaWordDocumentLog scope is created, which is why oLog
            ' starts as Nothing and is constructed only after the logger is configured.
            TalleRia.InterActive.Internal.SmIaTrace.ConfigureLogger(assemblyPath)
            oLog = New SmIaWordDocumentLog("WordDocument", "Create Proxy")
            Dim oWordDocument As New WordDocument()
            oWordDocument.Initialize(aWordDoc, metadata)

            Return OpenTIProxy(oWordDocument)
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "CreateFactory", ex.ToString, SmIaErrorLevel.Error)
            Throw
        Finally
            If oLog IsNot Nothing Then oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads name from the manifest folder with LoadFrom, then loads it again by its
    ''' AssemblyName through the AppDomain, so the returned assembly comes from a load by
    ''' identity. A failed LoadFrom is logged and yields Nothing, while a failure of the second
    ''' load propagates.
    ''' </summary>
    Private Shared Function LoadAssembly(ByVal manifestPath As String, ByVal name As String) As System.Reflection.Assembly
        Dim asm As System.Reflection.Assembly = Nothing
        Try
            asm = System.Reflection.Assembly.LoadFrom(manifestPath & "/" & name)
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "LoadAssembly", ex.ToString, SmIaErrorLevel.Error)
        End Try

        If (asm Is Nothing) Then
            Return Nothing
        End If
        asm = AppDomain.CurrentDomain.Load(asm.GetName())
        Return asm
    End Function

    ''' <summary>
    ''' Writes the VSTO add-in registration under the current user's Word Addins key. The .vsto
    ''' manifest must exist in sManifestPath; otherwise an ApplicationException is raised, which
    ''' the Catch logs. The key is opened writable or created, and FriendlyName, LoadBehavior,
    ''' Description and Manifest are set. The result is True when the key already existed and
    ''' False when it had to be created.
    ''' </summary>
    Private Shared Function RegisterAddInHKCU(ByVal sManifestPath As String, ByVal sAddinName As String) As Boolean
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "RegisterAddInHKCU")
        Try
            Dim bfound As Boolean = True
            Dim hk As Microsoft.Win32.RegistryKey

            'now write the registry entry
            Dim manifestFullPath As String = IO.Path.Combine(sManifestPath, "WordDocumentAddin.vsto")
            If (Not System.IO.File.Exists(manifestFullPath)) Then
                Throw New ApplicationException("Could not find VSTO addin: " & manifestFullPath)
            End If

            ' The stored Manifest value has its backslashes doubled, so
            ' C:\Apps\WordDocumentAddin.vsto is written as C:\\Apps\\WordDocumentAddin.vsto.
            manifestFullPath = manifestFullPath.Replace("\", "\\")

            ' VB string literals do not treat a backslash as an escape, so the key path is
            ' passed exactly as written, with the name built from the manifest folder appended
            ' last; the key is opened writable.
            hk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Office\\Word\\Addins\" & "\" & sAddinName, True)

            If (hk Is Nothing) Then
                hk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Office\\Word\\Addins\" & "\" & sAddinName)
                bfound = False
            End If

            If Not hk Is Nothing Then
                hk.SetValue("FriendlyName", "WordDocumentAddin - TalleRia InterActive Word integration")
                ' LoadBehavior 0 keeps Word from loading the add-in by itself at startup; this
                ' code connects it on demand by setting Connect = True after registration.
                hk.SetValue("LoadBehavior", 0)
                hk.SetValue("Description", "WordDocumentAddin - TalleRia InterActive Word integration")
                ' The |vstolocal suffix tells the VSTO runtime to run the add-in from the
                ' manifest's folder instead of installing it into the ClickOnce cache.
                hk.SetValue("Manifest", manifestFullPath & "|vstolocal")
                hk.Close()
            End If

            Return bfound
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "RegisterAddInHKCU", ex.ToString(), SmIaErrorLevel.Error)
        Finally
            oLog.Dispose()
        End Try
    End Function

    'unregisters the Word addin from the registry
    Private Sub UnregisterAddinHKCU()
        ' Reverses RegisterAddInHKCU for the manifest found by WordHelper.ManifestLookup. With
        ' no manifest it logs and returns. With the .vsto file absent it raises an
        ' ApplicationException that the Catch logs. Otherwise it deletes the key named after
        ' the manifest folder when that key is present.
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "UnregisterAddinHKCU")
        Try
            Dim manifestPath As String = WordHelper.ManifestLookup()

            If (String.IsNullOrEmpty(manifestPath)) Then
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "no Client found. Unregister Addin not possible.", SmIaErrorLevel.Info)
                Return
            End If

            ' Same backslash-to-underscore rule as InitAddinIfNeeded, so the key name matches
            ' the one that was registered.
            Dim manifestName As String = manifestPath.Replace("\", "_")

            Dim manifestFullPath As String = IO.Path.Combine(manifestPath, "WordDocumentAddin.vsto")
            If (Not System.IO.File.Exists(manifestFullPath)) Then
                Throw New ApplicationException("Unable to unregister addin. File not found: " & manifestFullPath)
            Else

                manifestFullPath = manifestFullPath.Replace("\", "\\")
                ' Opened read-only just to test whether the key exists; DeleteSubKey is called
                ' only when the key was found.
                Dim hk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Office\\Word\\Addins\" & "\" & manifestName)
                If Not hk Is Nothing Then
                    Microsoft.Win32.Registry.CurrentUser.DeleteSubKey("SOFTWARE\\Microsoft\\Office\\Word\\Addins\" & "\" & manifestName)
                    hk.Close()
                End If
            End If

        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "UnregisterAddInHKCU", ex.ToString(), SmIaErrorLevel.Error)
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ' Creates document in same appdomain of COM-Addin
    Private Shared Function CreateDocumentInCOMAddin(ByVal aWordDoc As Object, ByVal metadata As Object, ByVal addinName As String) As TalleRia.InterActive.Editor.TextInterface.ITextDocument
        'Log analog einhängen
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "CreateDocumentInCOMAddin")
        ' Builds the document through a classic COM add-in, using
        ' SmIaWordDocumentAddin.Connect when no name is given. A lookup failure becomes an
        ' ApplicationException, and a failed Connect is only logged. The add-in's Object must
        ' be an IDocumentFactory, and its NewDocument result is returned after both wrappers
        ' are released.
        Try
            Dim oWordDoc As Microsoft.Office.Interop.Word.Document = CType(aWordDoc, Microsoft.Office.Interop.Word.Document)

            Dim aCOMAddin As Microsoft.Office.Core.COMAddIn
            If (addinName Is Nothing) Then
                addinName = "SmIaWordDocumentAddin.Connect"
            End If

            Try
                ' COMAddIns.Item throws for an unknown name; the original exception is traced
                ' and replaced by one that names the add-in.
                aCOMAddin = CType(oWordDoc.Application.COMAddIns.Item(WordHelper.ToObj(addinName)), Microsoft.Office.Core.COMAddIn)
            Catch ex As Exception
                SmIaWordDocumentLog.MethodTrace("WordDocument", "CreateDocumentInCOMAddin", "Couldn't find addin: " & addinName & "; " & ex.ToString())
                Throw New ApplicationException("Couldn't find addin: " & addinName)
            End Try

            Try
                SmIaWordDocumentLog.Trace("WordDocument", "CreateDocumentInCOMAddin", "Connecting to Addin: " & addinName, SmIaErrorLevel.Info)
                aCOMAddin.Connect = True
            Catch ex As Exception
                SmIaWordDocumentLog.MethodTrace("WordDocument", "CreateDocumentInCOMAddin", "addin.Connect: " & ex.ToString())
            End Try

            ' CType throws InvalidCastException when the add-in's Object does not implement
            ' IDocumentFactory, and yields Nothing when Object is Nothing, which the check
            ' below turns into an ApplicationException.
            Dim docFactory As TalleRia.InterActive.Editor.TextInterface.IDocumentFactory = CType(aCOMAddin.Object, Editor.TextInterface.IDocumentFactory)
            If docFactory Is Nothing Then
                SmIaWordDocumentLog.MethodTrace("WordDocument", "CreateDocument", "Couldn't get DocumentFactory from Word")
                Throw New ApplicationException("Couldn't get DocumentFactory from Word")
            Else

                'Proxy nach aussen geben!!!
                Dim ret As Editor.TextInterface.ITextDocument = docFactory.NewDocument(aWordDoc, metadata)
                ' Both wrappers are released after NewDocument returns; the returned document
                ' is not one of them and stays usable by the caller.
                If System.Runtime.InteropServices.Marshal.IsComObject(docFactory) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(docFactory)
                If System.Runtime.InteropServices.Marshal.IsComObject(aCOMAddin) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(aCOMAddin)
                Return ret
            End If
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "CreateDocumentInCOMAddin", ex.ToString, SmIaErrorLevel.Error)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the AssemblyResolve handler that New added and releases the Word document
    ''' wrapper completely. ReleaseComObject returns the remaining count, and the loop repeats
    ''' until that count is 0; the field is then cleared and a full collection is forced. Any
    ''' other managed reference to the same wrapper is unusable afterwards.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "Dispose")
        Try
            RemoveHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
            If (mWordDoc IsNot Nothing) Then

                Do While System.Runtime.InteropServices.Marshal.IsComObject(mWordDoc) AndAlso (System.Runtime.InteropServices.Marshal.ReleaseComObject(mWordDoc) <> 0)
                Loop
                mWordDoc = Nothing
            End If
            GC.Collect()
        Finally
            oLog.Dispose()
        End Try
    End Sub

    Public ReadOnly Property CallInsertParagraph() As Boolean
        Get
            Return m_bCallInsertParagraph
        End Get
    End Property

    ''' <summary>
    ''' Reads CallInsertParagraph from the current user's registry, starting from True. If the
    ''' key is absent, OpenSubKey returns Nothing and GetValue throws, which is caught and
    ''' leaves True. If the key exists but the value does not, GetValue returns Nothing and
    ''' CType turns that into False. A DWORD 0 also gives False, and 1 gives True.
    ''' </summary>
    Public Sub GetInsertParagraphBehavior()
        Dim rKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

        m_bCallInsertParagraph = True

        Try
            Dim k As Microsoft.Win32.RegistryKey = rKey.OpenSubKey("Software\\TalleRia Integration\\InterActive\\SmIaWordDocument")
            m_bCallInsertParagraph = CType(k.GetValue("CallInsertParagraph"), Boolean)
            k.Close()
        Catch ex As Exception
            SmIaWordDocumentLog.MethodTrace("WordDocument", "GetInsertParagraphBehavior", "Exception: " & ex.Message)
        End Try

        SmIaWordDocumentLog.MethodTrace("WordDocument", "GetInsertParagraphBehavior", "InsertParagraphBehavior: Calling Range.InsertParagraph = " & m_bCallInsertParagraph.ToString())
    End Sub

    ''' <summary>
    ''' Binds this object to the Word document and loads its areas. Metadata that is a non-empty
    ''' string is parsed by LoadMetaData into AreaData records; Init creates bookmarks from them
    ''' and scans the document; the paragraph behavior is read last. It returns True whenever no
    ''' exception escapes.
    ''' </summary>
    Public Overrides Function Initialize(ByVal aWordDoc As Object, ByVal metadata As Object) As Boolean
        mWordDoc = CType(aWordDoc, Microsoft.Office.Interop.Word.Document)
        Try
            ' Application.ExecutablePath is the host process, so this logs the host's file
            ' version next to the CLR version; a failure while reading it is ignored because
            ' it only affects the log line.
            SmIaWordDocumentLog.Trace("WordDocument", "CreateDocument", "CLR: " & System.Environment.Version.ToString() & ", MSWord Version: V" + System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath).FileVersion, SmIaErrorLevel.Info)
        Catch ex As Exception
        End Try

        Dim md As AreaData() = Nothing

        If (Not metadata Is Nothing) Then

            ' Metadata that is not a string, or is an empty string, leaves md as Nothing, so
            ' Init creates no bookmarks and only scans what the document already contains.
            If (TypeOf metadata Is String) AndAlso (CType(metadata, String).Length > 0) Then
                MyBase.LoadMetaData(CType(metadata, String), md)
            End If

        End If

        Init(True, md)
        GetInsertParagraphBehavior()
        Return True
    End Function

    ''' <summary>
    ''' Shared by Initialize and LoadFromMemory. When data is given, a bookmark is added per
    ''' AreaData over its range, named from its type, id and this document's Id. When
    ''' scanDocument is set, bookmarks found by the base GetAreas are checked and added to
    ''' areaCollection, area attributes are applied, the format table is reloaded and the area
    ''' id counter is recomputed. m_bInitializing stays True throughout, so
    ''' OnAreaNotInAreaCollection adopts found areas without renaming them.
    ''' </summary>
    Private Sub Init(ByVal scanDocument As Boolean, Optional ByVal data As AreaData() = Nothing)

        ' Turns off Word's smart cut and paste, which would otherwise adjust spaces around
        ' pasted text; this is an application-wide option and is not restored here.
        mWordDoc.Application.Options.SmartCutPaste = False

        Try
            m_bInitializing = True

            If (Not data Is Nothing) AndAlso (data.ToString <> String.Empty) Then

                Dim d As AreaData
                For Each d In data
                    Dim bmkName As New WordArea.AreaBookmarkName("")
                    bmkName.Type = d.type
                    bmkName.IntAreaID = d.id
                    ' Me.Id reads the IaDocIdentifier custom property on first use, so
                    ' bookmark names include the document identifier, which the Id setter
                    ' later keeps in step through SynchronizeAreaBookmarks.
                    bmkName.DocumentId = Me.Id

                    ' A record whose start lies after its end, such as 120 to 80, aborts
                    ' initialization with an ApplicationException; the Finally block still
                    ' resets m_bInitializing.
                    If d.from > d.to Then
                        Log(SmIaErrorLevel.Trace, "SM-557 WordDocument.Init: Invalid bookmark range: " & d.from.ToString() & "-" & d.to.ToString())
                        Throw New ApplicationException("Invalid Bookmark detected: " & bmkName.BookmarkName & ". Please remove this bookmark before using this document or template.")
                    End If

                    mWordDoc.Bookmarks.Add(bmkName.BookmarkName, GetRange(d.from, d.to))
                Next

            End If ' has metadata

            If scanDocument Then
                'Creation of the area-collection
                Dim iHighestAreaID As Integer = Me.areaIdCounter

                'Loop through all areas, split all areas that overlap document end
                For Each newArea As WordArea In MyBase.GetAreas(AreaType.All, False)


                    ' Same range check for bookmarks already in the document; an area whose
                    ' start exceeds its end stops the scan with an exception naming its
                    ' bookmark.
                    If newArea.StartPosition > newArea.EndPosition Then
                        Log(SmIaErrorLevel.Trace, "SM-557 WordDocument.Init: Invalid bookmark range: " & newArea.BookmarkName & "; Start:" & newArea.StartPosition & "; End:" & newArea.EndPosition)
                        Throw New ApplicationException("Invalid Bookmark detected: " & newArea.BookmarkName & ". Please remove this bookmark before using this document or template.")
                    End If



                    ' Areas flagged as already in areaCollection are skipped and do not affect
                    ' the id counter below.
                    If Not newArea.InAreaCollection Then

                        ' Add all Areas to Areacollection
                        areaCollection.Add(newArea)


                        ' Tracks one above the highest id. Starting at 3, ids 5 then 7 give 6
                        ' and then 8; ids 5 then 6 give 6 and then 7.
                        If newArea.Id >= iHighestAreaID Then
                            iHighestAreaID = newArea.Id + 1
                        End If
                    End If
                Next

                ' Applies attribute fields found in the whole main document, plus any
                ' attributes loaded from memory; passing Nothing makes the area lookup go
                ' through areaCollection by bookmark name.
                CheckForAreaAttributes(mWordDoc.Range(), Nothing)

                ' The memory attributes belong to one load and have just been applied, so they
                ' are dropped before anything else could apply them again.
                m_areaAttributesGotFromMemory = Nothing
                LoadFormatString()

                'If there are no areas we have to check the IaLastAreaId property, if this is right we use it for Id initialization
                areaIdCounter = iHighestAreaID
                ' LastAreaId is 0 when the property is absent or not numeric, and the scan
                ' result then stands. Otherwise the counter becomes the larger of the scan
                ' value minus one and the stored id: a scan value of 6 with a stored 10 gives
                ' 10, and with a stored 2 it gives 5.
                Dim iLastAreaId As Integer = Me.LastAreaId
                If iLastAreaId > 0 Then
                    areaIdCounter = Math.Max(iHighestAreaID - 1, iLastAreaId)
                End If
            End If

        Finally
            m_bInitializing = False
        End Try
    End Sub


    Friend Property AvoidSynchronisationOfNewAreas() As Boolean
        Get
            Return m_bAvoidSynchronisationOfNewAreas
        End Get

        Set(ByVal Value As Boolean)
            m_bAvoidSynchronisationOfNewAreas = Value
        End Set
    End Property

    ''' <summary>
    ''' Called when a bookmark is found that is not yet an area. The factory wraps the bookmark
    ''' with id 0, and an invalid area has its bookmark deleted and yields Nothing. During Init,
    ''' or while synchronisation is suppressed, the area is returned unchanged. Otherwise a
    ''' dictation bookmark is deleted and ignored, and other types are run through
    ''' SynchronizeAreaBookmarks with new ids, which renames the area and adds it to
    ''' areaCollection.
    ''' </summary>
    Friend Function OnAreaNotInAreaCollection(ByVal bmkName As WordArea.AreaBookmarkName, ByVal oBmk As Microsoft.Office.Interop.Word.Bookmark) As Area
        Dim newArea As WordArea = CType(Me.GetFactory.NewArea(0, bmkName.Type, Me, oBmk), WordArea)

        If Not newArea.IsValid Then
            'Just an assurance that the bookmark is really deleted
            newArea.Delete(False)
            Return Nothing
        End If

        If m_bInitializing OrElse m_bAvoidSynchronisationOfNewAreas Then
            Return newArea
        End If

        If bmkName.Type = AreaType.Dictation Then
            newArea.Delete(False)
            Return Nothing
        End If

        ' --> CS: added to fix the problem in SMBS (speakable command "new paragraph" on a page w/o area) wouldn't work!
        Dim dicBkmToArea As New Hashtable(1)
        ' A one-entry table keyed by bookmark name limits the synchronisation to this area
        ' instead of the areas of its whole range; with True it receives a fresh id.
        dicBkmToArea.Add(bmkName.BookmarkName, newArea)
        Me.SynchronizeAreaBookmarks(newArea.Range, True, dicBkmToArea)

        Return newArea
    End Function


    ''' <summary>
    ''' Returns the packed attribute string stored in a field. Add-in fields carry it in
    ''' Field.Data, SET fields carry it between the quotes of their code, and other field types
    ''' give an empty string. For a field made by CreateAreaAttributeField with the code SET
    ''' ATTR_B1"B1;size=2;", the quoted part B1;size=2; is returned.
    ''' </summary>
    Private Function GetEncodedAttributeString(ByVal oFld As Microsoft.Office.Interop.Word.Field) As String
        If oFld.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldAddin Then
            Return oFld.Data
        ElseIf oFld.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldSet Then
            Return TalleRia.InterActive.Internal.Helper.GetContentBetweenQuotas(oFld.Code.Text)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Reads the attribute fields inside oRng, decodes each into a bookmark name and key/value
    ''' pairs, and assigns the values to the matching area through its default property; areas
    ''' are looked up in oAreas when given, otherwise in areaCollection. A field with a valid
    ''' bookmark name but no area is deleted, and a field with an invalid name is left alone.
    ''' Attributes kept from a memory load are applied afterwards the same way, and those
    ''' without an area are skipped.
    ''' </summary>
    Friend Sub CheckForAreaAttributes(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal oAreas As System.Collections.Hashtable)
        Dim oArea As WordArea
        Dim oAreaAttributeFields As System.Collections.Hashtable
        Dim oAreaAttributeField As Microsoft.Office.Interop.Word.Field

        Try
            ' Held for the whole method and released in Finally, so it is reset even when
            ' DecodeAreaAttributeString throws on badly formatted pairs.
            WordJumpPoint.AttributeLock = True

            oAreaAttributeFields = GetAreaAttributeFields(oRng, Nothing)
            For Each oAreaAttributeField In oAreaAttributeFields.Values
                Dim concattedKeyValuePairs As String
                Dim sBookmarkname As String
                Dim htAttributes As System.Collections.Hashtable

                concattedKeyValuePairs = GetEncodedAttributeString(oAreaAttributeField)
                Log(SmIaErrorLevel.Info, "AreaAttributes: checking bmk " & sBookmarkname)
                ' False means the first entry is not a valid area bookmark name, so the field
                ' is neither applied nor deleted; malformed pairs make the decoder throw,
                ' which ends the whole check.
                If Me.DecodeAreaAttributeString(concattedKeyValuePairs, sBookmarkname, htAttributes) Then
                    Log(SmIaErrorLevel.Info, "AreaAttributes: bmk valid")


                    oArea = Me.FindAreaInHashTableOrCache(sBookmarkname, oAreas)
                    If oArea Is Nothing Then
                        ' The field text is logged before deletion so the removed attributes
                        ' can be seen in the log.
                        Log(SmIaErrorLevel.Warning, String.Format("Found orphaned area attribute field. Deleting it... ({0})", WordHelper.FieldToString(oAreaAttributeField)))
                        oAreaAttributeField.Delete()
                    Else
                        Log(SmIaErrorLevel.Info, "AreaAttributes: area found")
                        Dim attrEntry As System.Collections.DictionaryEntry
                        For Each attrEntry In htAttributes
                            ' Keys and values are converted to strings; a key repeated in the
                            ' same field has already been reduced to its last value by the
                            ' decoder.
                            oArea(attrEntry.Key.ToString()) = attrEntry.Value.ToString()
                        Next
                    End If
                End If

            Next

            ' Restore area attributes from memory-data
            ' Remember: these attributes are only valid once-> so set them to nothing
            If (m_areaAttributesGotFromMemory IsNot Nothing) Then
                For Each oAttribute As AreaAttribute In m_areaAttributesGotFromMemory

                    'atm we only care about AreaAttributes here, might change in future
                    oArea = Me.FindAreaInHashTableOrCache(oAttribute.BookmarkName, oAreas)
                    If oArea IsNot Nothing Then
                        oArea(oAttribute.AttributeName) = oAttribute.AttributeValue
                    End If
                Next
            End If

        Finally
            WordJumpPoint.AttributeLock = False
        End Try
    End Sub

    ''' <summary>
    ''' Splits the packed string at semicolons. The first entry must be a valid area bookmark
    ''' name and the rest must be key=value. Empty entries, such as the one after the trailing
    ''' semicolon the encoder writes, are skipped; any other entry without exactly one equals
    ''' sign throws. B1;color=red;size=2; yields bookmark B1 with color=red and size=2, while
    ''' B1;a=b=c throws. A later duplicate key overwrites the earlier one, so keys and values
    ''' cannot contain ; or =.
    ''' </summary>
    Private Function DecodeAreaAttributeString(ByVal areaAttributeString As String, ByRef bookmarkName As String, ByRef attributes As System.Collections.Hashtable) As Boolean
        Dim oAreaAttributeKeyValuePairs As String() = areaAttributeString.Split(";".ToCharArray())
        Dim bmkName As New WordArea.AreaBookmarkName(oAreaAttributeKeyValuePairs(0))
        Log(SmIaErrorLevel.Info, "AreaAttributes: checking bmk " & oAreaAttributeKeyValuePairs(0))

        If bmkName.Valid Then
            Log(SmIaErrorLevel.Info, "AreaAttributes: bmk valid")

            bookmarkName = bmkName.BookmarkName
            attributes = New System.Collections.Hashtable
            Dim areaAttributeKeyValuePair As String
            Dim bFirst As Boolean = True
            For Each areaAttributeKeyValuePair In oAreaAttributeKeyValuePairs
                If bFirst Then
                    bFirst = False
                Else

                    Dim keyvalue As String() = areaAttributeKeyValuePair.Split("=".ToCharArray())
                    If keyvalue.Length = 2 Then
                        Log(SmIaErrorLevel.Info, "AreaAttributes: attribute added: key: " & keyvalue(0) & " value: " & keyvalue(1))
                        attributes.Item(keyvalue(0)) = keyvalue(1)
                    Else
                        If Len(areaAttributeKeyValuePair) = 0 Then
                            Continue For
                        End If

                        Log(SmIaErrorLevel.Error, "Attributes for Area " & bmkName.BookmarkName & " (id:" & bmkName.AreaID & ") are not formatted right (fieldData:'" & areaAttributeString & "')")
                        Throw New ApplicationException("Attributes for Area " & bmkName.BookmarkName & " (id:" & bmkName.AreaID & ") are not formatted right (fieldData:'" & areaAttributeString & "')")
                    End If
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inverse of DecodeAreaAttributeString: writes the name and a semicolon, then key=value;
    ''' for each attribute in Hashtable enumeration order, which is unspecified. Nothing is
    ''' escaped, so the decoder's limits on ; and = in keys and values hold here too.
    ''' </summary>
    Private Function EncodeAreaAttributeString(ByVal bookmarkName As String, ByVal attributes As System.Collections.Hashtable) As String
        Dim sb As New System.Text.StringBuilder("")
        sb.Append(bookmarkName & ";")
        Dim attrEntry As System.Collections.DictionaryEntry
        For Each attrEntry In attributes
            sb.AppendFormat("{0}={1};", attrEntry.Key, attrEntry.Value)
        Next
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Deletes the attribute fields returned by GetAreaAttributeFields(Nothing, Nothing); when
    ''' a field's Delete throws, for example because it is already gone, the failure is logged
    ''' and the loop carries on.
    ''' </summary>
    Friend Sub DeleteAreaAttributes(ByVal rng As Microsoft.Office.Interop.Word.Range)
        Dim oAreaAttributeField As Microsoft.Office.Interop.Word.Field

        SmIaWordDocumentLog.MethodTrace("WordDocument", "RemoveAreaAttributes", rng)
        Dim oAreaAttributeFields As System.Collections.Hashtable
        oAreaAttributeFields = GetAreaAttributeFields(Nothing, Nothing)
        For Each oAreaAttributeField In oAreaAttributeFields.Values
            Try
                oAreaAttributeField.Delete()
            Catch ex As Exception
                Log(SmIaErrorLevel.Info, "Field already deleted")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Without a table the lookup goes through areaCollection by bookmark name. With a table
    ''' only the table is consulted, and a missing key gives Nothing.
    ''' </summary>
    Private Function FindAreaInHashTableOrCache(ByVal bookmarkName As String, ByVal oAreas As System.Collections.Hashtable) As WordArea
        If oAreas Is Nothing Then
            Return Me.GetArea(bookmarkName)
        Else
            Return CType(oAreas.Item(bookmarkName), WordArea)
        End If
    End Function

    Public Overrides Function GetFactory() As Factory
        If mFactory Is Nothing Then
            mFactory = New WordFactory
        End If
        Return mFactory
    End Function


    ''' <summary>
    ''' Converts Word's selection positions into positions with field contents removed. Each
    ''' field between the document start and the selection end gets a width of its code length
    ''' plus result length plus 2, plus 1 more for a SET field. That width is subtracted from
    ''' the start if the field code begins before the selection start, and from the end if the
    ''' field result ends before the selection end. A SET field with a 7-character code and an
    ''' empty result before a cursor at 50 is 10 wide, so both values become 40.
    ''' </summary>
    Public Overrides Sub GetActualCursorPosition(ByRef startPos As Integer, ByRef endPos As Integer)
        Dim iSelStart As Integer
        Dim iSelEnd As Integer
        Dim oRng As Microsoft.Office.Interop.Word.Range
        Dim iFldCursorOffset As Integer

        iSelStart = mWordDoc.ActiveWindow.Selection.Range.Start
        iSelEnd = mWordDoc.ActiveWindow.Selection.Range.End

        oRng = Me.GetRange(0, mWordDoc.ActiveWindow.Selection.Range.End)

        startPos = iSelStart
        endPos = iSelEnd

        Dim oFld As Microsoft.Office.Interop.Word.Field

        For Each oFld In oRng.Fields
            Dim sFieldCode As String = oFld.Code.Text
            Dim sFieldResult As String = oFld.Result.Text

            ' Code or result text that is Nothing is treated as an empty string so the width
            ' formula below can still be applied.
            If sFieldCode Is Nothing Then
                sFieldCode = ""
            End If

            If sFieldResult Is Nothing Then
                sFieldResult = ""
            End If

            iFldCursorOffset = sFieldCode.Length + sFieldResult.Length + 2
            If oFld.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldSet Then
                iFldCursorOffset += 1
            End If

            If oFld.Code.Start < iSelStart Then
                startPos = startPos - iFldCursorOffset
            End If

            If oFld.Result.End < iSelEnd Then
                endPos = endPos - iFldCursorOffset
            End If


        Next oFld
    End Sub

    ''' <summary>
    ''' Reverse mapping of GetActualCursorPosition: walks the fields of the whole document in
    ''' order and adds each field's width to a position whenever the field code starts at or
    ''' before that position as already shifted. Because the shifted value is compared with
    ''' later fields, fields at 10 and 30, each 10 wide, move a start of 25 to 35 and then,
    ''' since 30 &lt;= 35, to 45. The result is applied directly to the Word selection.
    ''' </summary>
    Public Overrides Sub SetActualCursorPosition(ByVal startPos As Integer, ByVal endPos As Integer)
        Dim iSelStart As Integer
        Dim iSelEnd As Integer
        Dim oRng As Microsoft.Office.Interop.Word.Range
        Dim iFldCursorOffset As Integer

        iSelStart = startPos
        iSelEnd = endPos

        oRng = mWordDoc.Range()

        Dim oFld As Microsoft.Office.Interop.Word.Field

        For Each oFld In oRng.Fields
            Dim sFieldCode As String = oFld.Code.Text
            Dim sFieldResult As String = oFld.Result.Text

            If sFieldCode Is Nothing Then
                sFieldCode = ""
            End If

            If sFieldResult Is Nothing Then
                sFieldResult = ""
            End If
            iFldCursorOffset = sFieldCode.Length + sFieldResult.Length + 2

            If oFld.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldSet Then
                iFldCursorOffset += 1
            End If

            If oFld.Code.Start <= iSelStart Then
                iSelStart += iFldCursorOffset
            End If

            If oFld.Code.Start <= iSelEnd Then
                iSelEnd += iFldCursorOffset
            End If

        Next oFld

        mWordDoc.ActiveWindow.Selection.SetRange(iSelStart, iSelEnd)

    End Sub

    ''' <summary>
    ''' Reads the text of the given span through WordHelper.AntiProtectionGetText;
    ''' BuildSurroundingAreaStruct relies on it to measure and cut surrounding text.
    ''' </summary>
    Protected Overrides Function GetRawText(ByVal startPos As Integer, ByVal endPos As Integer) As String
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetRawText", startPos, endPos)
        Try
            Return WordHelper.AntiProtectionGetText(Me.GetRange(startPos, endPos))
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetRawText: " & ex.ToString())
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Serializes the document content to XML bytes: one RangeDataElement per story range
    ''' holding its RTF and bookmark offsets, plus the attributes of the areas in
    ''' areaCollection. metaData is set to a one-byte array. A COM error carrying the code that
    ''' this class treats as Word lacking memory is rethrown as SmIaWordException; other errors
    ''' are logged and rethrown.
    ''' </summary>
    Public Overrides Sub SaveToMemory(ByRef documentData() As Byte, ByRef metaData() As Byte)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "SaveToMemory")
        Dim oDoc As New DocumentMemoryRepresentation()
        ' For Each over Word's StoryRanges yields the first range of each story type in the
        ' document, so Count sizes the array to match the loop below.
        oDoc.DataElements = New RangeDataElement(Me.GetRanges().Count - 1) {}
        Try

            oDoc.AreaAttributes = Me.CollectAreaAttributes()

            Dim iRngCnt As Integer = 0
            Dim oRng As Microsoft.Office.Interop.Word.Range
            For Each oRng In Me.GetRanges()
                oDoc.DataElements(iRngCnt) = Me.SaveRangeToMemory(oRng)
                ' The story type is stored so that LoadFromMemory can find the matching story
                ' range in the target document.
                oDoc.DataElements(iRngCnt).StoryType = oRng.StoryType
                iRngCnt += 1
            Next oRng
            Dim serializer As New XmlSerializer(oDoc.GetType())

            Dim xmlStream As New MemoryStream()
            serializer.Serialize(xmlStream, oDoc)
            documentData = xmlStream.ToArray()
            ' New Byte(0) {} is a one-element array holding 0, because VB array bounds are
            ' upper bounds; the content itself travels in documentData.
            metaData = New Byte(0) {}
        Catch winWordAbort As COMException
            If winWordAbort.ErrorCode = &H800A13F8 Then
                Log(SmIaErrorLevel.Error, "Winword has not sufficient memory to complete the operation" & winWordAbort.ToString())
                Throw New SmIaWordException(&H80320259)
            Else
                Log(SmIaErrorLevel.Error, "Exception in SaveToMemory: " & winWordAbort.ToString())
                Throw
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in SaveToMemory: " & ex.ToString())
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the attributes of the areas in areaCollection into records of bookmark name,
    ''' attribute name and value. Keying them by bookmark name lets CheckForAreaAttributes find
    ''' the areas again after LoadFromMemory rescans the bookmarks.
    ''' </summary>
    Private Function CollectAreaAttributes() As AreaAttribute()
        Dim areaAttributes As New ArrayList
        For Each oWordArea As WordArea In Me.areaCollection
            For Each areaAttributeName As String In oWordArea.AttributeNames
                Dim oAttribute As New AreaAttribute
                oAttribute.BookmarkName = oWordArea.BookmarkName
                oAttribute.AttributeName = areaAttributeName
                oAttribute.AttributeValue = oWordArea(areaAttributeName)
                areaAttributes.Add(oAttribute)
            Next
        Next

        Return CType(areaAttributes.ToArray(GetType(AreaAttribute)), AreaAttribute())
    End Function

    ''' <summary>
    ''' Diagnostic only: names the process whose window currently holds the clipboard open, or
    ''' returns a short explanation when no window or process is found. An exception, such as
    ''' the process having exited, is logged and reported as Unknown.
    ''' </summary>
    Private Function GetOpenClipboardProcess() As String

        Try
            Dim winHandle As IntPtr
            winHandle = GetOpenClipboardWindow()

            If winHandle = IntPtr.Zero Then
                Return "GetOpenClipboardWindow returned 0"
            End If

            Dim processId As UInt32 = 0
            GetWindowThreadProcessId(winHandle, processId)

            If processId = 0 Then
                Return "Could not find process to window handle: " & winHandle.ToString()
            End If

            Dim myClipboardOwningProcess As Process = Process.GetProcessById(CInt(processId))

            If Not myClipboardOwningProcess Is Nothing Then
                Return myClipboardOwningProcess.ProcessName
            Else
                Return "Unknown process: Pid: " & processId.ToString()
            End If

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Error in getting open clipboard window : " & ex.ToString())
        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Captures a range as RTF plus bookmark offsets. The current clipboard content is saved
    ''' first. The range is then copied and its RTF read back from the clipboard, bookmark
    ''' positions are recorded relative to the range start, and the saved clipboard content is
    ''' put back. An empty range leaves DocData as Nothing but still records its bookmarks. A
    ''' failed copy logs which process blocks the clipboard and rethrows.
    ''' </summary>
    Public Function SaveRangeToMemory(ByVal oRange As Microsoft.Office.Interop.Word.Range) As RangeDataElement
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "SaveRangeToMemory")
        Try
            Dim startPos As Integer

            Dim savedDataObject As System.Windows.Forms.IDataObject = Nothing

            Try
                Log(SmIaErrorLevel.Info, "Saving clipboard data")
                ' Saving can fail when another process holds the clipboard; that is logged,
                ' and the method continues with nothing to restore later.
                savedDataObject = DataObjectSerializer.DataObjectFromClipboard()
            Catch ex As Exception
                Log(SmIaErrorLevel.Error, "Error in saving current clipboard data: " & ex.ToString())
            End Try

            Dim returnValue As RangeDataElement
            returnValue.DocData = Nothing

            If oRange.Text = Nothing Or oRange.Text = "" Then
                Log(SmIaErrorLevel.Info, "No text selected to save to memory.")
            Else
                Try
                    oRange.Copy()
                    Log(SmIaErrorLevel.Info, "Copy to clipboard succeeded.")
                    ' Reads the copied content in RTF format back from the clipboard; HideArea
                    ' and SaveToMemory both depend on this string to restore the content
                    ' later.
                    returnValue.DocData = CStr(DataObjectSerializer.DataObjectFromClipboard().GetData(System.Windows.Forms.DataFormats.Rtf))
                Catch ex As Exception
                    Dim clipboardBlockingApp As String = GetOpenClipboardProcess()

                    Log(SmIaErrorLevel.Error, "Error in copying range to clipboard:" & ex.ToString())
                    Log(SmIaErrorLevel.Error, "Clipboard blocking app: " & clipboardBlockingApp)
                    Throw
                End Try
            End If

            startPos = oRange.Start


            '*******************************************************************************
            'note that no track area is saved here: that is a speech-objekt and
            'should not influence the IA-Object-layout
            '*******************************************************************************
            ReDim returnValue.MetaData(oRange.Bookmarks.Count - 1)
            ' MetaData is sized to the range's bookmark count and filled by index; an entry
            ' that fails the bounds test below keeps its default value, so the array can
            ' contain empty slots.
            Dim i As Integer = 0
            For Each wordBookmark As Microsoft.Office.Interop.Word.Bookmark In oRange.Bookmarks

                Dim bmkInfo As New BookmarkInfo
                ' Offsets are relative to the range start: with the range at 100, a bookmark
                ' from 120 to 130 is stored as 20 to 30, which lets it be re-created at a
                ' different position on load.
                bmkInfo.Start = wordBookmark.Start - startPos
                bmkInfo.End = wordBookmark.End - startPos
                bmkInfo.Name = wordBookmark.Name

                If ((bmkInfo.Start >= 0) AndAlso (bmkInfo.End <= oRange.End - startPos)) Then
                    returnValue.MetaData(i) = bmkInfo
                End If

                i += 1
            Next wordBookmark

            Try

                ' Puts the user's previous clipboard content back after the copy; a failure
                ' here is logged but does not fail the save.
                If Not savedDataObject Is Nothing Then
                    Log(SmIaErrorLevel.Info, "Restoring clipboard data")
                    DataObjectSerializer.DataObjectToClipboard(savedDataObject)
                End If
            Catch ex As Exception
                Log(SmIaErrorLevel.Error, "Error in restoring previous clipboard data: " & ex.ToString())
            End Try

            Return returnValue
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in SaveRangeToMemory: " & ex.ToString())
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the document content from bytes written by SaveToMemory. The XML is
    ''' deserialized, which also keeps its area attributes for later, and areaCollection is
    ''' emptied. Each saved element is then loaded into the story range of the same type.
    ''' Finally Init(True) rebuilds the area collection from the bookmarks now in the document
    ''' and applies the kept attributes.
    ''' </summary>
    Public Overrides Sub LoadFromMemory(ByRef documentData() As Byte, ByRef metaData() As Byte)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "LoadFromMemory")
        Try
            Dim memdoc As DocumentMemoryRepresentation = DeserializeDocumentData(documentData)

            ' The collection is emptied before loading so that the rescan in Init rebuilds it
            ' from the bookmarks carried by the loaded content.
            CType(Me.areaCollection, WordAreaCollection).Clear()

            'the number of dataelements of a new word instance remains constant
            'after this operation.
            'Just the content of the bookmarks gets overwritten
            'If the metadata differ from the number of areas available then we can fix it
            'here to guarantee a clean start

            'load ranges (story ranges) into document
            '.   In principle every range has its own bookmark-metadata
            '.   (metadata bookmarks and doc-bookmarks start equally)
            '.   Additive, the story ranges keep their identity, if a range is empty
            '   or shrinks to zero
            '.   This is necessary as all instrumention works with the identity of area objects
            '.   and these should, for good reason, stay intakt.
            For i As Integer = 0 To memdoc.DataElements.Length - 1

                Dim rngData As RangeDataElement = memdoc.DataElements(i)

                Dim targetRange As Microsoft.Office.Interop.Word.Range = Nothing
                Try
                    ' StoryRanges.Item throws a COMException when the story type cannot be
                    ' mapped; that specific code is logged and the element skipped, while
                    ' other COM errors are rethrown.
                    targetRange = mWordDoc.StoryRanges.Item(rngData.StoryType)
                Catch ex As System.Runtime.InteropServices.COMException
                    If ex.ErrorCode = -2146822347 Then
                        'ArgumentOutOfRangeException => cannot map story type
                        'this can only happen, if we load an ADT, which was to a newer version of Word
                        Log(SmIaErrorLevel.Warning, String.Format("A document with an unknown StoryRange({0}) was loaded (properly it was saved with a higher word version). Ignoring this part of the document.", rngData.StoryType))
                    Else
                        Throw
                    End If
                End Try
                If targetRange IsNot Nothing Then
                    LoadRangeFromMemory(targetRange, rngData, False, False)
                End If
            Next i

            ' No AreaData is passed because the bookmarks come with the loaded ranges, so Init
            ' only scans, applies attributes and recomputes the id counter.
            Init(True)

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in LoadFromMemory: " & ex.ToString())
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads bytes produced by SaveToMemory with DTD processing prohibited and no resolver, so
    ''' parsing cannot pull in a DTD or fetch external resources. Documents whose Version is
    ''' above 99 are rejected. As a side effect the area attributes are kept in
    ''' m_areaAttributesGotFromMemory until CheckForAreaAttributes applies them.
    ''' </summary>
    Friend Function DeserializeDocumentData(ByVal documentData() As Byte) As DocumentMemoryRepresentation
        Dim deserializer As New XmlSerializer(GetType(DocumentMemoryRepresentation))
        Dim xmlStream As New MemoryStream(documentData)
        Dim readerSettings As New System.Xml.XmlReaderSettings()
        readerSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        readerSettings.XmlResolver = Nothing
        Dim oDoc As DocumentMemoryRepresentation = CType(deserializer.Deserialize(System.Xml.XmlReader.Create(xmlStream, readerSettings)), DocumentMemoryRepresentation)
        If (oDoc.Version > 99) Then
            Throw New TalleRia.InterActive.Internal.IaException("This document was created with a newer version and cannot be opened!")
        End If
        m_areaAttributesGotFromMemory = oDoc.AreaAttributes
        Return oDoc
    End Function

    ' --> AV : serialize
    Friend Function GetRanges() As Microsoft.Office.Interop.Word.StoryRanges
        Return mWordDoc.StoryRanges
    End Function
    ''' <summary>
    ''' Whole main-document range, passed through WordHelper.PrepareRange before use.
    ''' </summary>
    Friend Function GetRange() As Microsoft.Office.Interop.Word.Range
        Dim oRng As Microsoft.Office.Interop.Word.Range

        oRng = mWordDoc.Range()
        WordHelper.PrepareRange(oRng)

        Return oRng
    End Function

    ''' <summary>
    ''' Whole range of the given story, prepared the same way; StoryRanges.Item throws for a
    ''' story the document does not contain.
    ''' </summary>
    Friend Function GetRange(ByVal enStoryType As Microsoft.Office.Interop.Word.WdStoryType) As Microsoft.Office.Interop.Word.Range
        Dim oRng As Microsoft.Office.Interop.Word.Range

        oRng = mWordDoc.StoryRanges.Item(enStoryType)
        WordHelper.PrepareRange(oRng)

        Return oRng
    End Function

    Friend Function GetRange(ByVal enStoryType As Microsoft.Office.Interop.Word.WdStoryType, ByVal iStart As Integer, ByVal iEnd As Integer) As Microsoft.Office.Interop.Word.Range
        Dim oRng As Microsoft.Office.Interop.Word.Range

        oRng = mWordDoc.StoryRanges.Item(enStoryType)
        ' SetRange narrows the story range object just returned to the given start and end
        ' before it is prepared.
        oRng.SetRange(iStart, iEnd)

        WordHelper.PrepareRange(oRng)

        Return oRng
    End Function

    ''' <summary>
    ''' Splits at a position relative to the area. The area's start plus pos gives the document
    ''' position, which moves one further when the split position itself is excluded. An area
    ''' starting at 200 with pos 5 splits at 205, or at 206 when includeSplitPosition is False.
    ''' The deletion info computed by the other overload is discarded.
    ''' </summary>
    Public Overrides Function SplitArea(ByVal areaId As Integer, ByVal pos As Integer, ByVal includeSplitPosition As Boolean) As ISplitInfo
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "SplitArea", areaId, pos)
        Try
            Dim splitPos As Integer = Me.GetArea(areaId).Range.Start + pos
            If Not includeSplitPosition Then
                splitPos += 1
            End If
            Dim deletionInfo As IDeletionInfo
            Return SplitArea(splitPos, deletionInfo)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in SplitArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits the dictation area that GetCurrentArea picks at pos. deletionInfo is computed
    ''' first, while the areas still have their old extent, and the area is then split with
    ''' DoSplit. Without a dictation area there the result is Nothing, but deletionInfo is still
    ''' returned.
    ''' </summary>
    Public Overrides Overloads Function SplitArea(ByVal pos As Object, ByRef deletionInfo As IDeletionInfo) As ISplitInfo
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "SplitArea", pos)
        Try
            deletionInfo = GetDeletionInfo(pos)

            Dim oRng As Microsoft.Office.Interop.Word.Range = WordHelper.PosToRange(Me, pos)

            Dim curPos As CursorPosition
            Dim oArea As WordDictationArea = CType(Me.GetCurrentArea(oRng, curPos, AreaType.Dictation), WordDictationArea)

            If oArea IsNot Nothing Then
                Return oArea.DoSplit(oRng)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in SplitArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Collects deletion info for the dictation areas that the position range touches in one of
    ''' the embedded relations reported by Helper.GetRelativePosition. Only the first and last
    ''' such areas in collection order are asked, once each. Info objects that are Nothing are
    ''' dropped, and Nothing is returned when none remain.
    ''' </summary>
    Private Function GetDeletionInfo(ByVal pos As Object) As IDeletionInfo

        Dim oRng As Microsoft.Office.Interop.Word.Range = WordHelper.PosToRange(Me, pos)

        Dim col As WordAreaCollection = Me.GetAreas(oRng, AreaType.Dictation, False)
        Dim oFirstArea As WordDictationArea
        Dim oLastArea As WordDictationArea
        For Each oDictArea As WordDictationArea In col
            Dim relPos As RelativePosition = TalleRia.InterActive.Internal.Helper.GetRelativePosition(oRng.Start, oRng.End, oDictArea.Range.Start, oDictArea.Range.End)
            If relPos = RelativePosition.Embedded Or relPos = RelativePosition.EmbeddedStart Or relPos = RelativePosition.EmbeddedEnd Then
                If oFirstArea Is Nothing Then
                    oFirstArea = oDictArea
                End If
                oLastArea = oDictArea
            End If
        Next

        Dim areaDeletionInfos As New ArrayList
        If oFirstArea IsNot Nothing Then
            Dim info As Object = oFirstArea.GetAreaDeletionInfo(oRng)
            If info IsNot Nothing Then
                areaDeletionInfos.Add(info)
            End If
            ' When one area is both first and last it is asked once, so its info is not added
            ' twice.
            If oFirstArea IsNot oLastArea Then
                info = oLastArea.GetAreaDeletionInfo(oRng)
                If info IsNot Nothing Then
                    areaDeletionInfos.Add(info)
                End If
            End If

            If areaDeletionInfos.Count > 0 Then
                ' ToArray with SmIaAreaDeletionInfo requires each collected info to be of that
                ' type; an info of another type makes the call throw.
                Return New SmIaDeletionInfo(CType(areaDeletionInfos.ToArray(GetType(SmIaAreaDeletionInfo)), IAreaDeletionInfo()))
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Searches near the cursor and moves the selection only when a match is found. The search
    ''' range comes from a duplicate of the selection's section, or of the selection itself when
    ''' that fails. Forwards it runs from the selection end up to 500 words on; backwards it
    ''' runs from the section start to the selection start. Matching ignores case and
    ''' formatting, a match is selected, and the result tells whether one was found.
    ''' </summary>
    Public Overrides Function FindText(ByVal text As String, ByVal direction As Direction) As Boolean
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "FindText", text, direction)
        Try
            Dim oRng As Microsoft.Office.Interop.Word.Range = Nothing
            Const MAX_WORDS As Integer = 500


            'Note: using Section instead of Selection avoids overwriting Floditeht in an Autotext for WordDocs!
            '      WordBasic.SmIaFindText doesn't work for Floditext in Autotext, but XCommandExec does. So we can't switch to WordBasic.SmIaFindText!
            Try
                ' Duplicate gives a range that can be moved without touching the section or
                ' the selection; a failure here is ignored and handled by the fallback below.
                oRng = Me.SelectionRange.Sections.First.Range.Duplicate
            Catch ex As Exception

            End Try

            If oRng Is Nothing Then
                oRng = Me.SelectionRange.Duplicate
            End If

            Dim bIsSelection As Boolean = IsSelection()

            If direction = Direction.Forwards Then
                oRng.Start = Me.SelectionRange.End
                ' Word's MoveEnd stops at the story end, so near the end of the document the
                ' window is shorter than 500 words.
                oRng.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdWord, WordHelper.ToObj(MAX_WORDS))

                If Not bIsSelection Then
                    ' With a collapsed cursor the start moves back one word, so a match in the
                    ' word containing or just before the cursor can still be found.
                    oRng.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdWord, -1)
                End If
            Else
                Dim iSectionStart As Integer
                iSectionStart = 0

                Try
                    ' If the section cannot be read, the backward search starts at position 0,
                    ' the beginning of the document.
                    iSectionStart = Me.SelectionRange.Sections.First.Range.Start
                Catch ex As Exception
                End Try

                oRng.Start = iSectionStart
                oRng.End = Me.SelectionRange.Start

                If Not bIsSelection Then
                    ' With a collapsed cursor the end is extended by one word, so text right
                    ' after the cursor can be part of a backward match.
                    oRng.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdWord, 1)
                End If
            End If

            With oRng.Find
                .MatchCase = False
                .ClearFormatting()
                .Text = text
                .Forward = (direction = Direction.Forwards)

                .Execute()

                If .Found Then
                    ' Find.Execute on a Range redefines that range to the match when one is
                    ' found, so selecting it selects exactly the found text.
                    oRng.Select()
                End If

                Return .Found
            End With
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in FindText: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates a user-defined hybrid area over the current selection and splits the dictation
    ''' areas its edges cut through. An area under the selection start or end is kept only if
    ''' that edge is strictly inside its content. The hybrid area is created with
    ''' KeepTextOfNewAreas set, which Finally resets, and is added to areaCollection. Split
    ''' results go to leftSplitInfo and rightSplitInfo, which stay untouched when no split
    ''' happens.
    ''' </summary>
    Public Overrides Function InternalCreateAreaFromSelection(ByRef leftSplitInfo As ISplitInfo, ByRef rightSplitInfo As ISplitInfo) As IHybridArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InternalCreateAreaFromSelection")
        Try
            Dim curPos As CursorPosition = CursorPosition.Both
            Dim selStart As Integer = Me.SelectionStart
            Dim selEnd As Integer = Me.SelectionEnd

            Dim oSelRange As Microsoft.Office.Interop.Word.Range = Me.Selection.Range.Duplicate()
            Dim oRng As Microsoft.Office.Interop.Word.Range

            oRng = WordHelper.PosToRange(Me, selStart)
            Dim startArea As WordArea = CType(Me.GetCurrentArea(oRng, curPos, AreaType.All), WordArea)
            ' An edge sitting on an area's start or end is not treated as cutting it: for an
            ' area from 40 to 100, a selection starting at 40 gives OnStart and no left split,
            ' while one starting at 50 gives OnContent.
            If startArea IsNot Nothing And curPos <> CursorPosition.OnContent Then
                startArea = Nothing
            End If

            oRng = WordHelper.PosToRange(Me, selEnd)
            Dim endArea As WordArea = CType(Me.GetCurrentArea(oRng, curPos, AreaType.All), WordArea)
            If endArea IsNot Nothing And curPos <> CursorPosition.OnContent Then
                endArea = Nothing
            End If

            Dim hybridArea As WordHybridArea
            Try
                WordArea.KeepTextOfNewAreas = True
                ' The range is the duplicate captured before any split, so it still covers
                ' exactly the original selection; the id comes from the base counter.
                hybridArea = CType(Me.GetFactory().NewArea(MyBase.GetNextAreaId(), AreaType.UserDefinedHybridArea, Me, oSelRange), WordHybridArea)
                Me.areaCollection.Add(hybridArea)
            Finally
                WordArea.KeepTextOfNewAreas = False
            End Try
            '*****************************************************************************
            'split overlapped text areas
            '*****************************************************************************
            Dim identical As Boolean = False
            If (Not startArea Is Nothing) AndAlso (Not endArea Is Nothing) Then
                If startArea.Id = endArea.Id Then
                    identical = True
                End If
            End If

            ' Selection 50–80 inside a single dictation area 40–100 gives the same id at both
            ' edges and one split with both positions, reported in leftSplitInfo. Selection
            ' 50–120 over dictation areas 40–60 and 100–130 splits the first at 50 and the
            ' second at 120.
            If Not identical Then
                If Not startArea Is Nothing AndAlso startArea.Type = AreaType.Dictation Then
                    leftSplitInfo = Me.SimpleAreaSplit(startArea, selStart)
                End If
                If Not endArea Is Nothing AndAlso endArea.Type = AreaType.Dictation Then
                    rightSplitInfo = Me.SimpleAreaSplit(endArea, selEnd)
                End If
            Else
                If Not startArea Is Nothing AndAlso startArea.Type = AreaType.Dictation Then
                    leftSplitInfo = Me.SimpleAreaSplit(startArea, selStart, selEnd)
                End If
            End If
            Return hybridArea
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in CreateAreaFromSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Uses the live selection range as the anchor; GetRangeSurroundings builds the text and
    ''' the position.
    ''' </summary>
    Public Overrides Sub GetCursorSurroundings(ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetCursorSurroundings", maxWordsBefore, maxWordsAfter)
        Try
            GetRangeSurroundings(Me.SelectionRange, maxWordsBefore, maxWordsAfter, text, cursorPositionInText)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetCursorSurroundings: " + ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Adds to data the part of a jump point area that starts at pos and matches text in
    ''' length, classified by which ends of the area it reaches. The range from pos to the area
    ''' end is shortened or lengthened by the difference between the length of text and the
    ''' range's text length. Reaching only the start, only the end, or both then selects the
    ''' base helper, and touching neither gives a plain entry with the text and the area's type
    ''' and id. Empty text or an empty range adds nothing.
    ''' </summary>
    Protected Overrides Sub SegmentJumpPointArea(ByVal text As String, ByVal area As IJumpPointAreaEx, ByVal pos As Integer, ByRef data As System.Collections.ArrayList)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "SegmentJumpPointArea", text, pos)
        Try
            If (text Is Nothing) Or (text = "") Then
                Return
            End If

            Dim jp As WordJumpPoint = CType(area, WordJumpPoint)

            Dim startPos As Integer = jp.StartPosition
            Dim endPos As Integer = jp.EndPosition
            Dim oRng As Microsoft.Office.Interop.Word.Range

            'We give it pos as a start...
            oRng = jp.Range
            oRng = GetRange(pos, endPos)
            Dim iRangeTextLength As Integer = 0
            If (Not (oRng.Text Is Nothing)) Then
                iRangeTextLength = oRng.Text.Length
            End If
            If (iRangeTextLength > 0) Then
                ' Area 100–120, pos 105: the range 105–120 holds 15 characters. Text of 10
                ' characters moves the end by -5 to 115, which reaches neither end and gives a
                ' middle entry; text of 15 characters keeps the end at 120 and gives an end
                ' segment.
                oRng.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, text.Length - iRangeTextLength)
                If (pos = startPos) And (oRng.End <> endPos) Then
                    MyBase.SegmentJumppointStart(text, area, data)
                ElseIf (pos <> startPos) And (oRng.End = endPos) Then
                    MyBase.SegmentJumppointEnd(text, area, data)
                ElseIf (pos = startPos) And (oRng.End = endPos) Then
                    MyBase.SegmentFullJumppoint(text, area, data)
                Else
                    Dim insertedSurrData As TalleRia.Interop.SmIaInternalTI.SSurroundingData = Nothing
                    insertedSurrData.text = text
                    MyBase.SetSurroundingTypeAndID(area, insertedSurrData)
                    data.Add(insertedSurrData)
                End If
            End If

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in SegmentJumpPointArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Builds area-aware surrounding data on both sides of leftPos..rightPos; the selection
    ''' must be in the main text story, otherwise SmIaWordException is thrown. The left range
    ''' ends at leftPos and reaches up to maxWordsBefore words back. The right range starts at
    ''' rightPos and reaches up to maxWordsAfter words on, minus the final character when it
    ''' reaches the document end. Each range goes through BuildSurroundingAreaStruct, which
    ''' leaves m_oAllAreas holding the areas of the last non-empty range it processed.
    ''' </summary>
    Public Overrides Sub GetSurroundings(ByVal leftPos As Integer, ByVal rightPos As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef leftData() As TalleRia.Interop.SmIaInternalTI.SSurroundingData, ByRef rightData() As TalleRia.Interop.SmIaInternalTI.SSurroundingData)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetSurroundings", maxWordsBefore, maxWordsAfter)

        Try
            If mWordDoc.ActiveWindow.Selection.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory Then
                Log(SmIaErrorLevel.Warning, "GetSurroundings was called when current selection was in " & mWordDoc.ActiveWindow.Selection.StoryType.ToString())
                Throw New SmIaWordException(&H80330001)
            End If

            ' The snapshot is emptied before work starts; if both ranges turn out empty,
            ' BuildSurroundingAreaStruct never refills it and it stays empty for the caller.
            If m_oAllAreas IsNot Nothing Then
                m_oAllAreas.Clear()
            End If
            Dim oRngLeft As Microsoft.Office.Interop.Word.Range = GetRange(leftPos, rightPos)
            Dim oRngRight As Microsoft.Office.Interop.Word.Range = GetRange(leftPos, rightPos)

            oRngLeft.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseStart)
            ' MoveStart with a negative count moves backwards by words, so 5 words before
            ' becomes -5.
            oRngLeft.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdWord, -maxWordsBefore)
            leftData = BuildSurroundingAreaStruct(oRngLeft)

            oRngRight.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
            oRngRight.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdWord, maxWordsAfter)

            Dim iRightEnd As Integer = oRngRight.End

            ' The main story ends with a paragraph mark; when the range reaches it, the mark
            ' is cut off so it does not appear in the right-hand entries.
            If (iRightEnd = mWordDoc.Range().End) Then
                oRngRight.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
            End If

            rightData = BuildSurroundingAreaStruct(oRngRight)

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetCursorSurroundingsEx: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Surroundings of one area: its start and end are passed to GetSurroundings, and then the
    ''' visible, zero-length siblings starting at the same position are appended after the left
    ''' data. The area must exist, otherwise IaException is thrown.
    ''' </summary>
    Protected Overrides Sub GetSpeechAreaSurroundings(ByVal id As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef left() As TalleRia.Interop.SmIaInternalTI.SSurroundingData, ByRef right() As TalleRia.Interop.SmIaInternalTI.SSurroundingData)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetSpeechAreaSurroundings", id)
        Try
            Dim speechArea As WordArea = Me.GetArea(id)
            If speechArea Is Nothing Then
                Log(SmIaErrorLevel.Error, "could not find area with id=" & id.ToString())
                Throw New TalleRia.InterActive.Internal.IaException("could not find area with id=" & id.ToString())
            End If

            Me.GetSurroundings(speechArea.StartPosition, speechArea.EndPosition, maxWordsBefore, maxWordsAfter, left, right)
            TextDocumentLog.MethodTrace("SmIaWordDocument", "IInternalTI", "GetSpeechAreaSurroundings", "leftData", left)
            TextDocumentLog.MethodTrace("SmIaWordDocument", "IInternalTI", "GetSpeechAreaSurroundings", "rightData", right)

            If (Not m_oAllAreas Is Nothing) AndAlso (m_oAllAreas.Count > 0) Then
                Dim startPos As Integer = speechArea.StartPosition

                ' The sibling walk uses the snapshot GetSurroundings left in m_oAllAreas,
                ' beginning with the first area there that starts at the speech area's start.
                Dim oArea As WordArea = Me.InternalGetAreaStartingAt(startPos, Nothing)

                Dim aSiblings As New ArrayList

                'Nur Sibblings ausgeben. KEINE Parent-Areas, wie sie von GetAreas ausgegeben werden!
                '    <---------------------------------->            area to split
                '    <--->   <------>   <------>                      new siblings
                '             <----------------------->   <---->      new parent and child

                While oArea IsNot Nothing AndAlso oArea.Type <> AreaType.HybridArea AndAlso oArea.Id <> speechArea.Id AndAlso oArea.Visible AndAlso oArea.StartPosition = oArea.EndPosition
                    ' Empty sibling
                    Log(SmIaErrorLevel.Info, "Adding empty sibling: " & oArea.Id & " Start: " & oArea.StartPosition & " End: " & oArea.EndPosition)
                    ' Sibling entries carry no text and are positioned at the speech area's
                    ' start; the loop stops at the first area that is hybrid, is the speech
                    ' area itself, is invisible or has content.
                    MyBase.CreateSurroundingData(oArea.Type, Nothing, oArea, speechArea.StartPosition, aSiblings)
                    oArea = Me.InternalGetAreaStartingAt(speechArea.StartPosition, oArea)
                End While


                If aSiblings.Count > 0 Then
                    ' InsertRange(0, left) puts the existing left entries in front, so the
                    ' result is the left data followed by the empty siblings found here.
                    Dim aCopySiblings As New ArrayList(aSiblings)
                    If Not left Is Nothing Then
                        aCopySiblings.InsertRange(0, left)
                    End If
                    left = CType(aCopySiblings.ToArray(GetType(TalleRia.Interop.SmIaInternalTI.SSurroundingData)), TalleRia.Interop.SmIaInternalTI.SSurroundingData())
                End If
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetSpeechAreaSurroundings: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Turns a range into an ordered list of segments, each labelled with the area it belongs
    ''' to or as plain text. It snapshots the range's areas and walks forward from the range
    ''' start. At each position it picks the area there, corrects that choice for empty siblings
    ''' and area ends, and emits text up to whichever comes first of the next visible area start
    ''' and the current area's end, capped at the range end. Text outside areas becomes inText
    ''' entries, and an empty range or result gives Nothing.
    ''' </summary>
    Friend Function BuildSurroundingAreaStruct(ByVal oRng As Microsoft.Office.Interop.Word.Range) As TalleRia.Interop.SmIaInternalTI.SSurroundingData()
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "BuildSurroundingAreaStruct", oRng.Start)
        Try
            Dim curArea As WordArea
            If (oRng Is Nothing) Then
                Return Nothing
            End If
            Dim surrData As New ArrayList

            Dim start As Integer = oRng.Start
            Dim rangeEnd As Integer = oRng.End

            Dim rngText As String = Me.GetRawText(start, rangeEnd)
            Dim lengthText As Integer
            If rngText Is Nothing Then
                lengthText = 0
            Else
                lengthText = rngText.Length
            End If

            Dim bStrictlySplitPRangeAtEnd As Boolean = False
            ' When the raw text is exactly as long as the range (range 100–130 with 30
            ' characters), positions map one-to-one onto the string and segments are cut with
            ' Substring; otherwise each segment is read separately with GetRawText.
            If rangeEnd = start + lengthText Then
                bStrictlySplitPRangeAtEnd = True
            End If

            Dim i As Integer = start
            If i >= rangeEnd Then
                Return Nothing
            End If

            ' Fills m_oAllAreas, the snapshot that InternalGetAreaAt and
            ' InternalGetAreaStartingAt search below.
            Me.GetAreasFromRange(oRng)

            While i < rangeEnd
                Dim position As CursorPosition = CursorPosition.Both
                curArea = Me.InternalGetAreaAt(i, position)

                'if we are on an empty sibling of an area we search for a visible area
                Dim checkArea As WordArea
                ' On the start of an area, or on an empty area, the later areas starting at
                ' the same position are checked; the last one in the snapshot that has content
                ' and is visible replaces the current choice and counts as OnStart.
                If (Not curArea Is Nothing) AndAlso ((position = CursorPosition.OnStart) Or (curArea.EndPosition = curArea.StartPosition)) Then
                    checkArea = curArea
                    While Not checkArea Is Nothing
                        checkArea = Me.InternalGetAreaStartingAt(i, checkArea)
                        If ((Not checkArea Is Nothing) AndAlso (checkArea.EndPosition > checkArea.StartPosition) AndAlso checkArea.Visible) Then
                            curArea = checkArea
                            position = CursorPosition.OnStart
                        End If
                    End While
                End If

                'we are on the start of an empty sibling in the middle of a jumppoint
                If ((Not curArea Is Nothing) AndAlso (position = CursorPosition.OnEnd)) Then
                    'if we are at the start of an empty area we look for the last empty area
                    checkArea = Me.InternalGetAreaStartingAt(i, curArea)
                    ' When the position is the end of the chosen area, zero-length areas that
                    ' start here after it are skipped; the walk stops at the first area with
                    ' content starting here, which then becomes the current area.
                    While ((Not checkArea Is Nothing) AndAlso (checkArea.EndPosition = checkArea.StartPosition))
                        checkArea = Me.InternalGetAreaStartingAt(i, checkArea)
                    End While
                    'if we have an empty sibling we use it
                    If Not checkArea Is Nothing Then
                        curArea = checkArea
                    Else
                        'if we have no empty sublings at our start position we have to search for the right area
                        'we go up to the top jumppoint
                        checkArea = Me.InternalGetParent(curArea)
                        ' No such area starts here, so the walk climbs through the parents. A
                        ' parent ending at the same place is taken and climbing continues, and
                        ' a parent ending later is taken and ends the search. Running out of
                        ' parents, or meeting one that ends earlier, leaves the text
                        ' unassigned to any area.
                        Dim found As Boolean = False
                        While Not found
                            'if there is no parent we are on the highest parent area 
                            If checkArea Is Nothing Then
                                curArea = Nothing
                                found = True
                            ElseIf (checkArea.EndPosition = curArea.EndPosition) Then
                                'if there is a parent area with the same end position we take the parent
                                curArea = checkArea
                                checkArea = Me.InternalGetParent(curArea)
                            ElseIf (checkArea.EndPosition > curArea.EndPosition) Then
                                curArea = checkArea
                                found = True
                            Else
                                curArea = Nothing
                                found = True
                            End If
                        End While
                    End If
                End If


                ' Next visible area starting strictly after i, looked up in the document up to
                ' the story end rather than in the snapshot.
                Dim oSiblingArea As WordArea = Me.InternalGetNextAreaInCollection(i, True)

                If curArea IsNot Nothing Then
                    ' Segment end: with i at 100 inside area 90–150 and a visible sibling
                    ' starting at 120, the segment 100–120 is emitted for the area and the
                    ' walk continues at 120; without such a sibling it runs to 150, capped at
                    ' the range end.
                    If (oSiblingArea IsNot Nothing) AndAlso (oSiblingArea.StartPosition <= curArea.EndPosition) Then

                        'end position until first sibling
                        Dim segmentEnd As Integer = Math.Min(rangeEnd, oSiblingArea.StartPosition)

                        Dim lText As String
                        If bStrictlySplitPRangeAtEnd Then
                            lText = rngText.Substring(i - start, segmentEnd - i)
                        Else
                            lText = Me.GetRawText(i, segmentEnd)
                        End If

                        MyBase.CreateSurroundingData(curArea.Type, lText, curArea, i, surrData)
                        i = segmentEnd
                    Else

                        'end position until end of area
                        Dim segmentEnd As Integer = Math.Min(rangeEnd, curArea.EndPosition)

                        Dim lText As String
                        If bStrictlySplitPRangeAtEnd Then
                            lText = rngText.Substring(i - start, segmentEnd - i)
                        Else
                            lText = Me.GetRawText(i, segmentEnd)
                        End If

                        MyBase.CreateSurroundingData(curArea.Type, lText, curArea, i, surrData)
                        i = segmentEnd
                    End If
                ElseIf oSiblingArea IsNot Nothing Then

                    'create new BasicArea which is not handled by us
                    'end position until start of sibling.start
                    Dim segmentEnd As Integer = Math.Min(rangeEnd, oSiblingArea.StartPosition)

                    Dim lText As String
                    If bStrictlySplitPRangeAtEnd Then
                        lText = rngText.Substring(i - start, segmentEnd - i)
                    Else
                        lText = Me.GetRawText(i, segmentEnd)
                    End If

                    ' No area covers i but another area starts later, so the text up to that
                    ' start becomes plain text, capped at the range end.
                    MyBase.CreateSurroundingData(TalleRia.Interop.SmIaInternalTI.SurroundingType.inText, lText, Nothing, i, surrData)
                    i = segmentEnd
                Else

                    ' With neither an area at i nor one ahead, the rest of the range becomes
                    ' one plain-text entry and the walk ends.
                    Dim lText As String
                    If bStrictlySplitPRangeAtEnd Then
                        lText = rngText.Substring(i - start, rangeEnd - i)
                    Else
                        lText = Me.GetRawText(i, rangeEnd)
                    End If

                    MyBase.CreateSurroundingData(TalleRia.Interop.SmIaInternalTI.SurroundingType.inText, lText, Nothing, i, surrData)
                    Exit While
                End If
            End While

            ' Callers receive Nothing rather than an empty array when no entry was produced.
            If surrData.Count = 0 Then
                Return Nothing
            Else
                Dim text As TalleRia.Interop.SmIaInternalTI.SSurroundingData() = New TalleRia.Interop.SmIaInternalTI.SSurroundingData(surrData.Count - 1) {}
                surrData.CopyTo(text)
                Return text
            End If

        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in BuildSurroundingAreaStruct: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the snapshot in m_oAllAreas with the areas GetAreas returns for the range, with
    ''' excludeEnclosingAreas False, in the collection's order. InternalGetAreaAt depends on
    ''' that order because it stops at the first area starting past the position.
    ''' </summary>
    Protected Sub GetAreasFromRange(ByVal oRange As Microsoft.Office.Interop.Word.Range)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetAreasFromRange")
        Try
            If m_oAllAreas IsNot Nothing Then
                m_oAllAreas.Clear()
            End If

            Log(SmIaErrorLevel.Info, "Get areas of range: " & oRange.Start & " - " & oRange.End)

            Dim colAreas As WordAreaCollection
            colAreas = Me.GetAreas(oRange, AreaType.All, False)

            Dim oArea As WordArea

            For Each oArea In colAreas
                Log(SmIaErrorLevel.Info, "Area: " & oArea.Id)
                m_oAllAreas.Add(oArea)
            Next

            Log(SmIaErrorLevel.Info, "Number of areas in range: " & m_oAllAreas.Count)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetAllAreas: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Finds the area at pos by walking the snapshot in order. Areas ending before pos are
    ''' ignored, and the first area starting after pos ends the walk. A later match replaces an
    ''' earlier one, and cursor reports OnEnd, OnContent or OnStart; an area ending at pos beats
    ''' a following one starting at pos. With A 10–50, B 20–30 and C 30–40, pos 25 gives B
    ''' OnContent and pos 30 gives B OnEnd. cursor is left unchanged when nothing is found.
    ''' </summary>
    Protected Function InternalGetAreaAt(ByVal pos As Integer, ByRef cursor As CursorPosition) As WordArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InternalGetAreaAt", pos)
        Try
            Dim highestArea As WordArea = Nothing

            For Each nextArea As WordArea In m_oAllAreas

                If nextArea.EndPosition >= pos Then
                    If nextArea.StartPosition > pos Then
                        If highestArea IsNot Nothing Then
                            Log(SmIaErrorLevel.Info, "InternalGetAreaAt returns " & highestArea.Id)
                        Else
                            Log(SmIaErrorLevel.Info, "InternalGetAreaAt returns nothing")
                        End If
                        Return highestArea
                    End If
                    If nextArea.EndPosition = pos Then
                        cursor = CursorPosition.OnEnd
                        highestArea = nextArea
                    ElseIf nextArea.StartPosition < pos AndAlso nextArea.EndPosition > pos Then
                        cursor = CursorPosition.OnContent
                        highestArea = nextArea
                    ElseIf nextArea.StartPosition = pos Then
                        If highestArea IsNot Nothing AndAlso highestArea.EndPosition = pos Then
                            Log(SmIaErrorLevel.Info, "InternalGetAreaAt returns " & highestArea.Id)
                            Return highestArea
                        Else
                            cursor = CursorPosition.OnStart
                            highestArea = nextArea
                        End If
                    End If
                End If
            Next

            If highestArea IsNot Nothing Then
                Log(SmIaErrorLevel.Info, "InternalGetAreaAt returns " & highestArea.Id)
            Else
                Log(SmIaErrorLevel.Info, "InternalGetAreaAt returns nothing")
            End If
            Return highestArea
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in InternalGetAreaAt: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Iterator over the areas starting exactly at pos. With no predecessor it returns the
    ''' first such area in snapshot order; otherwise it returns the first such area listed after
    ''' the predecessor, matched by id. Nothing means there are no more, and a predecessor
    ''' missing from the snapshot also gives Nothing. Callers loop by passing back the previous
    ''' result.
    ''' </summary>
    Protected Function InternalGetAreaStartingAt(ByVal pos As Integer, ByRef oPredecessor As WordArea) As WordArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InternalGetAreaStartingAt", pos)
        Try
            Dim bReturnNext As Boolean = False

            If oPredecessor Is Nothing Then
                bReturnNext = True
            End If

            For Each nextArea As WordArea In m_oAllAreas

                If nextArea.StartPosition = pos Then
                    If bReturnNext Then
                        Log(SmIaErrorLevel.Info, "InternalGetAreaStartingAt returns " & nextArea.Id)
                        Return nextArea
                    End If
                End If

                If oPredecessor IsNot Nothing AndAlso nextArea.Id = oPredecessor.Id Then
                    bReturnNext = True
                End If
            Next

            Log(SmIaErrorLevel.Info, "InternalGetAreaStartingAt returns nothing")

            Return Nothing
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in InternalGetAreaStartingAt: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Walks AllAreas in order up to the area itself, or up to the first area that starts after
    ''' it. It keeps the last earlier area for which MyBase.IsEmbeddedOrEqual(oArea, otherArea)
    ''' holds and which ends after the area's start. Unlike the other Internal helpers it reads
    ''' the full collection, not the snapshot, and reading AllAreas resets the collection's
    ''' filter options.
    ''' </summary>
    Protected Function InternalGetParent(ByVal oArea As WordArea) As WordArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InternalGetParent", oArea.Id)
        Try
            Dim lastParent As WordArea = Nothing
            Dim otherArea As Area

            For Each otherArea In Me.AllAreas
                If otherArea.Id = oArea.Id OrElse otherArea.StartPosition > oArea.StartPosition Then
                    Exit For
                ElseIf MyBase.IsEmbeddedOrEqual(oArea, otherArea) AndAlso oArea.StartPosition < otherArea.EndPosition Then
                    lastParent = CType(otherArea, WordArea)
                End If
            Next

            If lastParent IsNot Nothing Then
                Log(SmIaErrorLevel.Info, "InternalGetParent returns " & lastParent.Id)
            Else
                Log(SmIaErrorLevel.Info, "InternalGetParent returns nothing")
            End If

            Return lastParent
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in InternalGetParent: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Searches from pos to the end of the story and returns the first area, in GetAreas order,
    ''' that starts strictly after pos and is visible when bVisibleOnly is set; an area starting
    ''' exactly at pos is not returned.
    ''' </summary>
    Protected Function InternalGetNextAreaInCollection(ByVal pos As Integer, ByVal bVisibleOnly As Boolean) As WordArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "InternalGetNextAreaInCollection", pos)
        Try
            Dim range As Microsoft.Office.Interop.Word.Range = Me.GetRange(pos, pos)
            range.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdStory, 1)

            For Each oNextArea As Area In Me.GetAreas(range, AreaType.All, False)

                If oNextArea.StartPosition > pos Then
                    If Not bVisibleOnly OrElse oNextArea.Visible Then
                        Log(SmIaErrorLevel.Info, "InternalGetNextAreaInCollection returns " & oNextArea.Id)

                        Return CType(oNextArea, WordArea)
                    End If
                End If
            Next oNextArea

            Return Nothing
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in InternalGetNextAreaInCollection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Text around an area's range, leaving the area's own text out; an unknown id raises
    ''' ArgumentException.
    ''' </summary>
    Public Overrides Sub GetAreaSurroundings(ByVal id As Integer, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef text As String, ByRef cursorPositionInText As Integer)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetAreaSurroundings", id, maxWordsBefore, maxWordsAfter)
        Try
            Dim oArea As WordArea = Me.GetArea(id)

            If oArea Is Nothing Then
                Throw New ArgumentException("Area with ID " & id & " was not found")
            End If

            GetRangeSurroundings(oArea.Range, maxWordsBefore, maxWordsAfter, text, cursorPositionInText)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetAreaSurroundings: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds plain surrounding text: up to maxWordsBefore words ending at the range start,
    ''' followed by up to maxWordsAfter words starting at the range end, with jump point fields
    ''' filtered out. The range's own text is not included. rangePositionInText marks where that
    ''' text would sit, which is the length of the filtered before-text: a before-text of "the
    ''' quick " gives 10.
    ''' </summary>
    Private Sub GetRangeSurroundings(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal maxWordsBefore As Integer, ByVal maxWordsAfter As Integer, ByRef surroundingText As String, ByRef rangePositionInText As Integer)
        Dim sText As String = ""
        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); duplicating oRangeBefore, oRangeAfter")
        Dim oRngBefore As Microsoft.Office.Interop.Word.Range = oRng.Duplicate
        Dim oRngAfter As Microsoft.Office.Interop.Word.Range = oRng.Duplicate

        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); collapsing oRangeBefore")
        oRngBefore.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseStart)
        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); moving to end of oRangeBefore")
        oRngBefore.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdWord, -maxWordsBefore)

        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); collapsing oRangeAfter")
        oRngAfter.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)

        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); moving to end of oRangeAfter")
        oRngAfter.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdWord, maxWordsAfter)

        Dim iAfterEnd As Integer = oRngAfter.End
        ' Reaching the document end means the range includes the final paragraph mark, which
        ' is cut off.
        If (iAfterEnd = Me.WordDoc.Range().End) Then
            Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); cut off paragraph")
            oRngAfter.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
        End If

        sText = ""

        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); FilterSurroundingText()")
        ' Len of Nothing is 0, so a before-range that yields no text puts the position at 0.
        sText = Me.FilterSurroundingText(oRngBefore)
        rangePositionInText = Len(sText)

        Log(SmIaErrorLevel.Info, "GetRangeSurroundings(); FilterSurroundingText()")
        sText = sText + Me.FilterSurroundingText(oRngAfter)
        surroundingText = sText

        Log(SmIaErrorLevel.Info, "EXIT GetRangeSurroundings()")
    End Sub

    ' --> AV : private helper to filter out every field and use text of the result
    Public Function FilterSurroundingText(ByVal oRng As Microsoft.Office.Interop.Word.Range) As String
        Dim start As Integer = oRng.Start
        Dim sText As String
        Dim oFld As Microsoft.Office.Interop.Word.Field

        Log(SmIaErrorLevel.Info, "FilterSurroundingText(); passing every field in jumppoint")
        'skips overlapped jumppoints
        For Each oFld In WordJumpPoint.GetJPFields(oRng, False)
            sText += WordHelper.AntiProtectionGetText(Me.GetRange(start, WordHelper.GetWordFieldStart(oFld)))
            start = WordHelper.GetWordFieldEnd(oFld)
        Next oFld

        If oRng.End > start Then
            Log(SmIaErrorLevel.Info, "FilterSurroundingText(); AntiProtectionGetText()")
            ' This adds the text after the last field, or the whole range when there is no
            ' field; sText stays Nothing when nothing is appended.
            sText += WordHelper.AntiProtectionGetText(Me.GetRange(start, oRng.End))
        End If


        Return sText
    End Function


    ''' <summary>
    ''' Casts the base lookup by id to WordArea.
    ''' </summary>
    Public Overloads Function GetArea(ByVal id As Integer) As WordArea
        Return CType(MyBase.GetArea(id), WordArea)
    End Function

    ''' <summary>
    ''' Returns the text between two areas, passed through Word's CleanString. The range starts
    ''' at 0. Its end is set first, to the start of area toId, or for -1 to one character before
    ''' the story end. Its start then moves to the end of area fromId unless fromId is -1. End
    ''' is set before Start because Word moves End along when Start is set past it; an area
    ''' ending at 40 and one starting at 70 give the text of 40–70.
    ''' </summary>
    Public Overrides Function GetTextBetweenAreas(ByVal fromId As Integer, ByVal toId As Integer) As String
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetTextBetweenAreas", fromId, toId)
        Try
            Dim rng As Microsoft.Office.Interop.Word.Range = mWordDoc.Range(0, 0)

            If toId <> -1 Then
                Dim oArea As WordArea = Me.GetArea(toId)
                rng.End = oArea.Range.Start
            Else
                rng.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdStory, 1)
                rng.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
            End If
            If fromId <> -1 Then
                Dim oArea As WordArea = Me.GetArea(fromId)
                rng.Start = oArea.Range.End
            End If

            Return rng.Application.CleanString(WordHelper.AntiProtectionGetText(rng))
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in GetTextBetweenAreas: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores the four entries of the base format table in the IaFormatString property, each
    ''' converted by StringToHexString and joined with commas; LoadFormatString reverses this.
    ''' </summary>
    Private Sub SaveFormatString()
        Dim sb As New System.Text.StringBuilder()
        sb.AppendFormat("{0},", SmIaTextDocumentBase.StringToHexString(MyBase.formatStringTable(0)))
        sb.AppendFormat("{0},", SmIaTextDocumentBase.StringToHexString(MyBase.formatStringTable(1)))
        sb.AppendFormat("{0},", SmIaTextDocumentBase.StringToHexString(MyBase.formatStringTable(2)))
        sb.AppendFormat("{0}", SmIaTextDocumentBase.StringToHexString(MyBase.formatStringTable(3)))
        Me.FormatString = sb.ToString()
    End Sub
    ''' <summary>
    ''' Restores the format table from IaFormatString. An empty property changes nothing;
    ''' otherwise the value is split at commas and the first four parts are converted back with
    ''' HexStringToString. Fewer than four parts makes the indexing throw.
    ''' </summary>
    Private Sub LoadFormatString()
        Dim sFormat As String = Me.FormatString
        If sFormat = "" Then Return
        Dim formatStrings() As String = sFormat.Split(",".ToCharArray())
        MyBase.formatStringTable(0) = SmIaTextDocumentBase.HexStringToString(formatStrings(0))
        MyBase.formatStringTable(1) = SmIaTextDocumentBase.HexStringToString(formatStrings(1))
        MyBase.formatStringTable(2) = SmIaTextDocumentBase.HexStringToString(formatStrings(2))
        MyBase.formatStringTable(3) = SmIaTextDocumentBase.HexStringToString(formatStrings(3))
    End Sub


    ''' <summary>
    ''' Rewrites the attribute field of an area that has attributes: the old field, looked up by
    ''' bookmark name in allAttributes, is deleted and a new one is created from the current
    ''' values. An area without attributes is left alone, old field included.
    ''' </summary>
    Public Sub PersistAreaAttributes(ByVal oArea As WordArea, ByVal allAttributes As Hashtable)
        If oArea.AttributesCount > 0 Then
            Dim oOldField As Microsoft.Office.Interop.Word.Field = CType(allAttributes.Item(oArea.BookmarkName), Microsoft.Office.Interop.Word.Field)
            If Not oOldField Is Nothing Then
                oOldField.Delete()
            End If
            CreateAreaAttributeField(oArea)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a SET field holding the packed attributes at the start of the area. Fields.Add
    ''' puts the SET keyword before the given text, so for bookmark B1 with size=2 the code
    ''' reads SET ATTR_B1"B1;size=2;", which GetEncodedAttributeString reads back from between
    ''' the quotes.
    ''' </summary>
    Private Function CreateAreaAttributeField(ByVal oArea As WordArea) As Microsoft.Office.Interop.Word.Field
        'Would've called this method from WordArea, but had to use mWordDoc-object
        Dim oRng As Microsoft.Office.Interop.Word.Range = oArea.Range
        oRng.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseStart)

        Dim concattedKeyValuePairs As String = Me.EncodeAreaAttributeString(oArea.BookmarkName, oArea.GetAreaAttributesHashtable())
        ' ShowCodes False displays the field result rather than its code.
        mWordDoc.Fields.Add(oRng, Microsoft.Office.Interop.Word.WdFieldType.wdFieldSet, "ATTR_" & oArea.BookmarkName & """" & concattedKeyValuePairs & """", False).ShowCodes = False
    End Function

    ''' <summary>
    ''' Saves the document under fileName. A .dot or .dotx name selects wdFormatTemplate; else the
    ''' save format comes from WordDocumentSaveFormat: swdNORMAL selects wdFormatDocument, and
    ''' anything else selects wdFormatDocumentDefault.
    ''' If SaveAs fails with the COM code handled below, a plain Save is made instead. The
    ''' out-of-memory code becomes SmIaWordException, and other errors are logged and rethrown.
    ''' </summary>
    Public Overrides Sub Save(ByVal fileName As String, ByVal metaData As Object)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "Save", fileName)
        Dim wdsaveFormat As Microsoft.Office.Interop.Word.WdSaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault
        Try
            Log(SmIaErrorLevel.Info, "WordSaveFormat is set to " & Me.WordDocumentSaveFormat.ToString)
            Dim f As New System.IO.FileInfo(fileName)
            If f.Extension = ".dot" Then
                wdsaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatTemplate
            ElseIf f.Extension = ".dotx" Then
                wdsaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatTemplate
            ElseIf Me.WordDocumentSaveFormat = Editor.TextInterface.WordSaveFormat.swdNORMAL Then
                wdsaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocument
            Else
                wdsaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault
            End If
            Log(SmIaErrorLevel.Info, "Word SaveFormat set to " & wdsaveFormat.ToString)
            ' The base hook and PrepareSave run before SaveAs, so their changes are part of
            ' the saved file.
            MyBase.BeforeSave()
            PrepareSave()
            Try
                mWordDoc.SaveAs(WordHelper.ToObj(fileName), wdsaveFormat)
            Catch winword As COMException
                If winword.ErrorCode = &H800A1066 Then  'SaveAs can fail e.g. for read-only documents, but the file seems to be saved partially properly, so save again
                    mWordDoc.Save()
                Else
                    Throw
                End If
            End Try
        Catch winword As COMException
            If winword.ErrorCode = &H800A13F8 Then 'out of memory 
                Log(SmIaErrorLevel.Error, "Winword has not sufficient memory to complete the operation" & winword.ToString())
                Throw New SmIaWordException(&H80320259)
            Else
                Log(SmIaErrorLevel.Error, "Exception in SmIaWordDocument.Save: " & winword.ToString())
                Throw
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception thrown in SmIaWordDocument.Save: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    Public ReadOnly Property WordDoc() As Microsoft.Office.Interop.Word.Document
        Get
            Return mWordDoc
        End Get
    End Property

    ''' <summary>
    ''' Stored in the IaDocGUID custom document property through the default DocProperty
    ''' accessor; reading gives an empty string when the property is absent.
    ''' </summary>
    Public Overrides Property Guid() As String
        Get
            Return Me("IaDocGUID")
        End Get
        Set(ByVal Value As String)
            Me("IaDocGUID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Default accessor for custom document properties. Reading returns the property's value,
    ''' or an empty string when the lookup fails. Writing first tries to add the property,
    ''' ignoring the error when it already exists, and then sets its value, so an assignment
    ''' creates or updates it; an error in that final set is not caught.
    ''' </summary>
    Default Friend Property DocProperty(ByVal sName As String) As String
        Get
            Log(SmIaErrorLevel.Info, "GetDocProperty")
            Try
                Return SmIaWordDocumentProperty.Value(SmIaWordDocumentProperties.Item(sName, Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try
            Return ""
        End Get
        Set(ByVal Value As String)
            Log(SmIaErrorLevel.Info, "SetDocProperty(" & sName & "," & Value & ")")
            Try
                SmIaWordDocumentProperties.Add(sName, Value, Me.WordDoc.CustomDocumentProperties)
            Catch ex As Exception

            End Try

            SmIaWordDocumentProperty.Value(SmIaWordDocumentProperties.Item(sName, Me.WordDoc.CustomDocumentProperties)) = Value

        End Set
    End Property

    ''' <summary>
    ''' Kept in IaRecoveryId; RemoveAdditionalMetaData clears and deletes it.
    ''' </summary>
    Public Overrides Property RecoveryId() As String
        Get
            Return Me("IaRecoveryId")
        End Get
        Set(ByVal Value As String)
            Me("IaRecoveryId") = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached in the base class and loaded from IaDocIdentifier on first read; an absent
    ''' property caches an empty string. Setting it writes the property and re-synchronizes
    ''' bookmarks across the document without new ids, since bookmark names carry the document
    ''' id.
    ''' </summary>
    Public Overrides Property Id() As String
        Get
            Log(SmIaErrorLevel.Info, "GetDocumentID")
            If (MyBase.Id Is Nothing) Then
                MyBase.Id = Me("IaDocIdentifier")
            End If
            Return MyBase.Id
        End Get
        Set(ByVal Value As String)
            Log(SmIaErrorLevel.Info, "SetDocumentID(" & Value & ") ")
            MyBase.Id = Value
            Me("IaDocIdentifier") = Value
            Me.SynchronizeAreaBookmarks(Me.WordDoc.Range(), False)
        End Set
    End Property

    Public Property FormatString() As String
        Get
            Return Me("IaFormatString")
        End Get
        Set(ByVal Value As String)
            Me("IaFormatString") = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer.TryParse leaves 0 when the property is absent or not a number, which Init treats
    ''' as no stored value.
    ''' </summary>
    Public Property LastAreaId() As Integer
        Get
            Dim iLastAreaID As Integer = 0
            Integer.TryParse(Me("IaLastAreaId"), iLastAreaID)
            Return iLastAreaID
        End Get
        Set(ByVal Value As Integer)
            Me("IaLastAreaId") = Value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' True only when the Word selection is in the main text story; a selection in another
    ''' story counts as invalid.
    ''' </summary>
    Public Overrides Function IsCursorInValidArea() As Boolean
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "RemoveAdditionalMetaData")
        Try

            If (mWordDoc.ActiveWindow.Selection.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory) Then
                Log(SmIaErrorLevel.Info, "Current selection range is NOT in valid area: " & mWordDoc.ActiveWindow.Selection.StoryType.ToString())
                Return False
            End If

            Return True

        Finally
            oLog.Dispose()
        End Try
    End Function

    'Resets all additional document properties 
    Public Overrides Sub RemoveAdditionalMetaData()
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "RemoveAdditionalMetaData")
        Try


            ' Clearing the values first runs the setters, so Id = "" also re-synchronizes
            ' bookmark names before the properties are deleted. Each deletion is tried on its
            ' own, so a missing property does not stop the others.
            RecoveryId = ""
            Id = ""
            Guid = ""
            FormatString = ""
            Try
                SmIaWordDocumentProperty.Delete(SmIaWordDocumentProperties.Item("IaRecoveryId", Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try

            Try
                SmIaWordDocumentProperty.Delete(SmIaWordDocumentProperties.Item("IaDocGUID", Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try

            Try
                SmIaWordDocumentProperty.Delete(SmIaWordDocumentProperties.Item("IaDocIdentifier", Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try

            Try
                SmIaWordDocumentProperty.Delete(SmIaWordDocumentProperties.Item("IaFormatString", Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try

            Try
                SmIaWordDocumentProperty.Delete(SmIaWordDocumentProperties.Item("IaLastAreaId", Me.WordDoc.CustomDocumentProperties))
            Catch ex As Exception
            End Try
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes hidden-formatted text from the document's story ranges. Hidden text is made
    ''' visible first so that Find can match it, and the view setting is put back afterwards.
    ''' </summary>
    Private Sub RemoveHiddenText()
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "RemoveHiddenText")
        Dim lOriginalShowHiddenText As Boolean
        Try
            lOriginalShowHiddenText = Me.WordDoc.ActiveWindow.View.ShowHiddenText
            Me.WordDoc.ActiveWindow.View.ShowHiddenText = True

            For Each rngTmpStory As Microsoft.Office.Interop.Word.Range In Me.WordDoc.StoryRanges
                ReplaceInStoryRange(rngTmpStory)
            Next
            Me.WordDoc.ActiveWindow.View.ShowHiddenText = lOriginalShowHiddenText
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Find with empty search and replacement text, plus Font.Hidden and Format set, matches
    ''' runs of hidden text and replaces them with nothing. Execute gets Missing for the other
    ''' arguments and wdReplaceAll for Replace, and wrap continue covers the whole story.
    ''' </summary>
    Private Sub ReplaceInStoryRange(ByVal rngStory As Microsoft.Office.Interop.Word.Range)

        rngStory.Find.ClearFormatting()
        rngStory.Find.Replacement.ClearFormatting()
        rngStory.Find.Text = ""
        rngStory.Find.Replacement.Text = ""
        rngStory.Find.Font.Hidden = 1
        rngStory.Find.Wrap = Microsoft.Office.Interop.Word.WdFindWrap.wdFindContinue
        rngStory.Find.Forward = True
        rngStory.Find.Format = True
        rngStory.Find.MatchCase = False
        rngStory.Find.MatchWholeWord = False
        rngStory.Find.MatchWildcards = False
        rngStory.Find.MatchSoundsLike = False
        rngStory.Find.MatchAllWordForms = False

        Dim oReplaceAll As Object = Microsoft.Office.Interop.Word.WdReplace.wdReplaceAll
        Dim oMissing As Object = System.Type.Missing

        rngStory.Find.Execute(oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oMissing, oReplaceAll, oMissing, oMissing, oMissing, oMissing)
    End Sub

    ''' <summary>
    ''' Wraps the current Word selection in an InternalWordSelection and, when store is True,
    ''' records its position right away.
    ''' </summary>
    Public Overrides Function GetTextSelection(ByVal store As Boolean) As TextSelection
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetTextSelection", store)
        Try
            Dim s As New InternalWordSelection(Me)
            If store Then
                s.Store()
            End If
            Return s
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetTextSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Length of the main story's text, or -1 if reading it fails.
    ''' </summary>
    Public Overrides ReadOnly Property TextLength() As Integer
        Get
            Dim iLength As Integer = -1
            Try
                iLength = Me.WordDoc.StoryRanges.Item(Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory).Text.Length
            Catch ex As Exception
                Log(SmIaErrorLevel.Error, "Exception in TextLength: " & ex.ToString)
            End Try
            Return iLength
        End Get
    End Property


    'Default Parameter are not supported with overloaded functions
    Friend Overloads Function GetArea(ByVal bookmarkName As String) As WordArea
        ' Lookup by bookmark name in areaCollection, used where attribute fields and
        ' synchronisation refer to areas by bookmark.
        Return CType(Me.areaCollection, WordAreaCollection).AreaByBookmarkName(bookmarkName)
    End Function

    ''' <summary>
    ''' Sets the shared areaCollection's filter to all area types and returns that same
    ''' collection, so the filter stays in place for later users of areaCollection.
    ''' </summary>
    Public ReadOnly Property AllAreas(Optional ByVal sorted As Boolean = False) As AreaCollection
        Get
            Log(SmIaErrorLevel.Info, "AllAreas")
            Me.areaCollection.FilterOptions = New AreaCollection.AreaFilterOptions(AreaType.All, False, True, Editor.TextInterface.Direction.Undefined, False, Nothing)

            Return Me.areaCollection
        End Get
    End Property

    ''' <summary>
    ''' Builds filter options from the type, the range and the exclusion flag, and casts the
    ''' base result to WordAreaCollection.
    ''' </summary>
    Public Overloads Function GetAreas(ByVal range As Microsoft.Office.Interop.Word.Range, ByVal type As AreaType, ByVal excludeEnclosingAreas As Boolean) As WordAreaCollection
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetAreas", type, excludeEnclosingAreas)

        Try

            Return CType(MyBase.GetAreas(New AreaCollection.AreaFilterOptions(type, False, False, Editor.TextInterface.Direction.Undefined, excludeEnclosingAreas, range)), WordAreaCollection)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetAreas: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Calls nest, and only the outermost BeginChanging turns screen updating off: with Begin,
    ''' Begin, End, End the screen stays frozen until the second End.
    ''' </summary>
    Friend Sub BeginChanging()
        If (mChangingCounter = 0) Then
            mWordDoc.Application.ScreenUpdating = False
        End If
        mChangingCounter += 1
    End Sub

    ''' <summary>
    ''' Screen updating comes back on when the count reaches zero. An extra End drives the count
    ''' negative, which resets it to zero and throws after updating has been re-enabled.
    ''' </summary>
    Friend Sub EndChanging()
        mChangingCounter -= 1
        If (mChangingCounter <= 0) Then
            mWordDoc.Application.ScreenUpdating = True
            If (mChangingCounter < 0) Then
                mChangingCounter = 0
                Throw New ApplicationException("IaAreaBase.EndInitialize called more often than BeginInitialize!")
            End If
        End If
    End Sub

    Friend ReadOnly Property IsChanging() As Boolean
        Get
            Return mChangingCounter > 0
        End Get
    End Property

    ''' <summary>
    ''' Collects the areas in range, enclosing ones excluded, keyed by bookmark name, and runs
    ''' the synchronisation on them. The memory attributes are cleared afterwards because
    ''' CheckForAreaAttributes inside that call has just applied them.
    ''' </summary>
    Friend Sub SynchronizeAreaBookmarks(ByVal range As Microsoft.Office.Interop.Word.Range, ByVal bAssignNewIDs As Boolean)
        Dim oAreas As New System.Collections.Hashtable
        Dim oArea As WordArea
        For Each oArea In GetAreas(range, AreaType.All, True)
            oAreas.Add(oArea.BookmarkName, oArea)
        Next

        Me.SynchronizeAreaBookmarks(range, bAssignNewIDs, oAreas)

        'set nothing is important (reset area attributes)
        m_areaAttributesGotFromMemory = Nothing
    End Sub

    ''' <summary>
    ''' Attribute fields in the range are first applied under the old bookmark names, and the
    ''' field table is then collected. Each given area gets a new id when bAssignNewIDs is set
    ''' (otherwise -1 is passed) and is removed from areaCollection if listed under its old
    ''' name. It is then renamed by SynchronizeName, re-added and has its attribute field
    ''' rewritten under the new name. Word's undo list is cleared after each area, so the user
    ''' cannot undo these changes.
    ''' </summary>
    Friend Sub SynchronizeAreaBookmarks(ByVal range As Microsoft.Office.Interop.Word.Range, ByVal bAssignNewIDs As Boolean, ByVal oAreas As System.Collections.Hashtable)
        Dim newId As Integer = -1

        'check if there are area attribute fields!
        CheckForAreaAttributes(range, oAreas)

        'Check for Pre/Post-AttributeFields
        Dim areaAttributeFields As System.Collections.Hashtable = GetAreaAttributeFields(range, Nothing)

        For Each oArea As WordArea In oAreas.Values

            Dim oldBookmarkName As String = oArea.BookmarkName

            If bAssignNewIDs Then
                newId = MyBase.GetNextAreaId()
            End If

            If Not Me.GetArea(oldBookmarkName) Is Nothing Then
                Me.areaCollection.Delete(oArea)
            End If

            oArea.SynchronizeName(newId, False)
            Me.areaCollection.Add(oArea)

            SynchronizeAreaAttributesForArea(oArea, oldBookmarkName, areaAttributeFields)

            mWordDoc.UndoClear()
        Next

    End Sub

    ''' <summary>
    ''' The field keyed by the old bookmark name is replaced by a fresh one that encodes the
    ''' area's current name and attributes; an area without such a field gets none.
    ''' </summary>
    Private Sub SynchronizeAreaAttributesForArea(ByVal oArea As WordArea, ByVal sOldBookmarkName As String, ByVal attributeFields As System.Collections.Hashtable)
        If attributeFields.ContainsKey(sOldBookmarkName) Then
            CType(attributeFields(sOldBookmarkName), Microsoft.Office.Interop.Word.Field).Delete()
            Me.CreateAreaAttributeField(oArea)
        End If
    End Sub

    ''' <summary>
    ''' Adds the add-in to the VSTO user inclusion list. The first Modulus element of
    ''' WordDocumentAddin.vsto is wrapped into an RSAKeyValue XML string with a fixed exponent,
    ''' and the VSTO runtime assembly is loaded by its full name. By reflection an
    ''' AddInSecurityEntry is built from the manifest Uri and that key and passed to
    ''' UserInclusionList.Add. A missing modulus logs and returns; a missing runtime is rethrown
    ''' to the outer Catch, which logs it, so failures are not passed to the caller.
    ''' </summary>
    Private Shared Sub AddSecurityEntry(ByVal addinpath As String)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "AddSecurityEntry")
        Try
            Dim key As String = Nothing

            Dim xmlFile As New System.Xml.XmlDocument
            ' Without a resolver, loading the manifest does not fetch external resources.
            xmlFile.XmlResolver = Nothing
            xmlFile.Load(System.IO.Path.Combine(addinpath, "WordDocumentAddin.vsto"))

            Dim nodeList As System.Xml.XmlNodeList = Nothing
            Dim rsaKey As String = Nothing

            nodeList = xmlFile.GetElementsByTagName("Modulus")

            If (nodeList IsNot Nothing) Then
                ' An empty node list returns Nothing for index 0, which leads to the
                ' missing-key branch below.
                Dim node As System.Xml.XmlNode = nodeList(0)
                If (node IsNot Nothing) Then
                    rsaKey = node.InnerText
                End If
            End If

            If rsaKey Is Nothing Then
                SmIaWordDocumentLog.Trace("WordDocument", "AddSecurityEntry", "Could not read RSAKey out of vsto file.", SmIaErrorLevel.Error)
                Return
            End If

            key = "<RSAKeyValue><Modulus>" & rsaKey & "</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

            Dim manifestLocation As String = System.IO.Path.Combine(addinpath, "WordDocumentAddin.vsto").Replace("\", "//")
            Dim manifestURL As New Uri(manifestLocation)

            Dim vstoRuntimeAssemblyName As New System.Reflection.AssemblyName("Microsoft.VisualStudio.Tools.Office.Runtime.v10.0, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
            Dim vstoRuntimeAssembly As Reflection.Assembly = Nothing
            Try
                vstoRuntimeAssembly = Reflection.Assembly.Load(vstoRuntimeAssemblyName)
            Catch ex As Exception
                SmIaWordDocumentLog.Trace("WordDocument", "AddSecurityEntry", "VSTO Runtime 4.0 not installed. This is required.", SmIaErrorLevel.Error)
                Throw
            End Try


            SmIaWordDocumentLog.Trace("WordDocument", "AddSecurityEntry", "VSTO Runtime loaded successfully.", SmIaErrorLevel.Info)

            Dim args(1) As Object
            args(0) = manifestURL
            args(1) = key
            Dim addInSecurityEntryType As Type = Nothing
            ' GetType returns Nothing for a type the runtime does not contain, in which case
            ' nothing is registered and no error is logged.
            addInSecurityEntryType = vstoRuntimeAssembly.GetType("Microsoft.VisualStudio.Tools.Office.Runtime.Security.AddInSecurityEntry")

            If addInSecurityEntryType IsNot Nothing Then
                Dim addInSecurityEntry As Object = Activator.CreateInstance(addInSecurityEntryType, args)

                Dim userInclusionListType As Type = vstoRuntimeAssembly.GetType("Microsoft.VisualStudio.Tools.Office.Runtime.Security.UserInclusionList")
                If userInclusionListType IsNot Nothing Then
                    Dim methodArgs(0) As Object
                    methodArgs(0) = addInSecurityEntry
                    userInclusionListType.InvokeMember("Add", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.InvokeMethod, Nothing, Nothing, methodArgs)
                End If
            End If
        Catch ex As Exception
            SmIaWordDocumentLog.Trace("WordDocument", "AddSecurityEntry", "Exception occurred in AddSecurityEntry: " & ex.ToString, SmIaErrorLevel.Error)
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Routes instance log lines to the shared trace with a fixed class and method label.
    ''' </summary>
    Private Sub Log(ByVal logLevel As SmIaErrorLevel, ByVal str As String)
        SmIaWordDocumentLog.Trace("WordDocument", "WordDocument", str, logLevel)
    End Sub

    ''' <summary>
    ''' Returns the area at the start of the selection, trying dictation areas first and any
    ''' type second; cursorPosition receives where the collapsed selection lies relative to the
    ''' area found.
    ''' </summary>
    Public Overrides Function GetCurrentArea(ByRef cursorPosition As TalleRia.InterActive.Editor.TextInterface.CursorPosition) As Editor.TextInterface.IArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetCurrentArea", cursorPosition)
        Try
            'duplicate necessary, because otherwise changes selection
            Dim oRng As Microsoft.Office.Interop.Word.Range = Me.SelectionRange.Duplicate
            oRng.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseStart)

            'Only dictation-areas can be active
            Dim oCurrentArea As IArea = GetCurrentArea(oRng, cursorPosition, AreaType.Dictation)
            If oCurrentArea Is Nothing Then
                'if no dictation-area found look for complete-sentences
                oCurrentArea = GetCurrentArea(oRng, cursorPosition, AreaType.All)
            End If

            Return oCurrentArea
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetCurrentArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Checks each area of the given type in the range with IsCurrentArea and keeps a match if
    ''' it is the first one or lies within the previous choice according to
    ''' Helper.IsEmbeddedOrEqual: 10–100 followed by 20–50 picks 20–50, and a later 60–90 is
    ''' then ignored. cursorPosition is reset to Both and passed ByRef into each check, so it
    ''' holds the value from the last candidate that matched.
    ''' </summary>
    Public Overloads Function GetCurrentArea(ByVal range As Microsoft.Office.Interop.Word.Range, ByRef cursorPosition As CursorPosition, ByRef areaType As AreaType) As Editor.TextInterface.IArea
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetCurrentArea", cursorPosition, areaType)
        Try
            Dim collAreas As WordAreaCollection = Me.GetAreas(range, areaType, False)
            Dim oFoundArea As WordArea = Nothing

            cursorPosition = CursorPosition.Both

            Dim iMinAreaStart As Integer = -1
            Dim iMinAreaEnd As Integer = -1

            For Each candidate As WordArea In collAreas
                If Me.IsCurrentArea(range, cursorPosition, candidate) Then
                    ' In case of multiple different areas the last embedded area is selected
                    If (oFoundArea Is Nothing) Or TalleRia.InterActive.Internal.Helper.IsEmbeddedOrEqual(candidate.StartPosition, candidate.EndPosition, iMinAreaStart, iMinAreaEnd) Then
                        iMinAreaStart = candidate.StartPosition
                        iMinAreaEnd = candidate.EndPosition
                        oFoundArea = candidate
                    End If
                End If
            Next

            If (oFoundArea Is Nothing) Then
                Log(SmIaErrorLevel.Info, "GetCurrentArea(no area found) EXIT")
            End If

            Return oFoundArea
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetCurrentArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Tells whether range lies inside oArea, and where. A range reaching outside the area
    ''' gives False, and a range equal to the area counts only for an empty area, as OnEnd.
    ''' Otherwise a collapsed range at the area's end is OnEnd, one at its start is OnStart, and
    ''' anything else inside is OnContent. For area 10–20: 20–20 OnEnd, 10–10 OnStart, 12–15
    ''' OnContent, while 10–20 and 5–12 give False. cursorPosition changes only when True is
    ''' returned.
    ''' </summary>
    Public Function IsCurrentArea(ByVal range As Microsoft.Office.Interop.Word.Range, ByRef cursorPosition As CursorPosition, ByVal oArea As WordArea) As Boolean

        Dim oLog As New SmIaWordDocumentLog("WordDocument", "IsCurrentArea", cursorPosition)
        Try
            If Not IsNothing(oArea) Then
                If (oArea.Exists) Then

                    Dim oRng As Microsoft.Office.Interop.Word.Range = oArea.Range
                    Dim iStartArea As Integer = oRng.Start
                    Dim iEndArea As Integer = oRng.End

                    Dim startPos As Integer = range.Start
                    Dim endPos As Integer = range.End


                    If (startPos < iStartArea) Or (endPos > iEndArea) Then
                        Log(SmIaErrorLevel.Info, "IsCurrentArea (cursorPosition: " & cursorPosition & "): false EXIT")
                        Return False
                    ElseIf (startPos = iStartArea) And (endPos = iEndArea) Then
                        ' if the selection is totally included in the area
                        If iStartArea = iEndArea Then
                            cursorPosition = CursorPosition.OnEnd
                            Log(SmIaErrorLevel.Info, "IsCurrentArea (cursorPosition: " & cursorPosition & "): true EXIT")
                            Return True
                        End If
                    Else
                        If iEndArea = endPos And startPos = endPos Then
                            cursorPosition = CursorPosition.OnEnd
                        ElseIf iStartArea = startPos And endPos = startPos Then
                            cursorPosition = CursorPosition.OnStart
                        Else
                            cursorPosition = CursorPosition.OnContent
                        End If
                        Log(SmIaErrorLevel.Info, "IsCurrentArea (cursorPosition: " & cursorPosition & "): true EXIT")
                        Return True
                    End If
                End If
            End If
            Log(SmIaErrorLevel.Warning, "IsCurrentArea (cursorPosition: " & cursorPosition & "): false !oArea == NULL! EXIT")
            Return False
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in IsCurrentArea: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try

    End Function

    Public Overrides Function GetRelativeCursorPos(ByVal areaId As Integer) As CursorPosition
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "GetRelativeCursorPos", areaId)
        Try
            Dim position As CursorPosition
            ' Both signals that the selection is not inside the area, or that the area cannot
            ' be found.
            If Me.IsCurrentArea(Me.SelectionRange, position, Me.GetArea(areaId)) Then
                Return position
            Else
                Return CursorPosition.Both
            End If
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in GetRelativeCursorPos: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try

    End Function

    ' --> AV: new function to be called after execution of speech commands to check if the selection
    '         was changed outside of the VBA (e.g. clicking the mouse or key strokes)
    Public Overrides Function HasSelectionChanged() As Boolean
        SmIaWordDocumentLog.MethodTrace("WordDocument", "HasSelectionChanged", "")
        ' Compares against the position last recorded by StoreSelection on the selection
        ' created in the constructor.
        Return m_oStoredSelection.HasSelectionChanged()
    End Function

    'CS: workaround... don't use it if you are not sure what you do 
    '    it was only introduced to make FN Backspace work
    Friend Sub ForceSelectionChanged()
        ' Marks both the stored selection and the base class's text selection as changed;
        ' textSel must be an InternalWordSelection or the cast throws.
        m_oStoredSelection.ForceSelectionChanged()
        CType(Me.textSel, InternalWordSelection).ForceSelectionChanged()

    End Sub

    Public Overrides Function RestoreSelection() As Boolean
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "RestoreSelection")
        Try
            ' Returns True whenever Restore completes; a failure is rethrown rather than
            ' reported as False.
            m_oStoredSelection.Restore()
            Return True
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in RestoreSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function

    Public Overrides Sub StoreSelection()
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "StoreSelection")
        Try
            m_oStoredSelection.Store()
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in StoreSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    ' --> AV: to avoid statements like if next char is a enter move the cursor till
    ' you reach a new word, that's the deep reason why the document has to remove the
    ' selection und don't the InternalWordSelection itself!!!
    Public Overrides Sub ClearSelection(ByVal dir As Direction)
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "ClearSelection", dir)
        Try
            Dim oRng As Microsoft.Office.Interop.Word.Range = Me.SelectionRange()

            ' Collapses toward the end for Forwards and toward the start for Backwards; any
            ' other direction keeps the range as it is, and SelectNoActivate then applies it
            ' to the Word selection.
            If dir = Direction.Forwards Then
                oRng.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
            ElseIf dir = Direction.Backwards Then
                oRng.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseStart)
            End If

            Me.SelectNoActivate(oRng)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in ClearSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Sub

    Public Overrides Function IsSelection() As Boolean
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "IsSelection")
        Try
            Dim oRng As Microsoft.Office.Interop.Word.Range = Me.SelectionRange()
            ' True when the selection covers at least one position rather than being a bare
            ' insertion point.
            Return (Not oRng.End = oRng.Start)
        Catch ex As Exception
            Log(SmIaErrorLevel.Error, "Exception in IsSelection: " & ex.ToString)
            Throw
        Finally
            oLog.Dispose()
        End Try
    End Function


    ' ***********************************************************************************************
    ' Takes care of cases where user has selected some text and then U compound jumppoint has inserted.
    ' Case A: Adjusts the selection so the new area is is selected and does not contain any existing arrs.
    ' Case B: Does not modify the selection if
    '         - the new area is fully embedded in existing areas   OR
    '         - there are no existing areas in it at all
    ' ***********************************************************************************************
    Protected Overrides Sub AdjustSelectionForJumpPoints()
        ' Moves the selection end so that a new area does not cut a jump point in half. The
        ' selection's surrounding entries are scanned for JumppointStart and JumppointEnding
        ' entries, noting the first start whose area has no ending in the selection and the
        ' first ending whose area has no start. If that ending comes first, or is the only one
        ' found, the selection ends at its area's end, one character earlier for an ending
        ' entry. Otherwise it ends where the unmatched start's area begins.
        Dim oLog As New SmIaWordDocumentLog("WordDocument", "AdjustSelectionForJumpPoints")
        Try
            Dim surrData() As TalleRia.Interop.SmIaInternalTI.SSurroundingData

            surrData = MyBase.BuildSurroundingAreaStruct(Me.SelectionStart, Me.SelectionEnd)

            If Not surrData Is Nothing AndAlso surrData.Length > 0 Then

                Dim aJumppointBeginnings As New ArrayList
                Dim aJumppointEndings As New ArrayList

                'special cases for adjusting the selection - see the comment on the case function below 
                Dim imaxEndReferenceIndex As Integer
                Dim iminStartReferenceIndex As Integer

                ' collect the surr data indexes for opening and closing ranges
                For indexSurroundingData As Integer = 0 To surrData.Length - 1
                    ' The indexes of opening and closing entries are kept so the search below
                    ' can pair them by areaId.
                    If surrData(indexSurroundingData).type = TalleRia.Interop.SmIaInternalTI.SurroundingType.JumppointStart Then
                        aJumppointBeginnings.Add((indexSurroundingData))
                    ElseIf surrData(indexSurroundingData).type = TalleRia.Interop.SmIaInternalTI.SurroundingType.JumppointEnding Then
                        aJumppointEndings.Add((indexSurroundingData))
                    End If
                Next
                'by default we want to keep both jumppoints in the area
                imaxEndReferenceIndex = -1
                iminStartReferenceIndex = -1

                'searching for an opening jumppoint which should not be in
                For Each dataIndex As Integer In aJumppointBeginnings
                    Dim found As Boolean = False
                    'search for the ending jumppoint not in the area
                    For k As Integer = 0 To aJumppointEndings.Count - 1
                        If found Then Exit For 'since we found no area matches
                        'if the ending is in the area we have to check the other starts
                        If surrData(dataIndex).areaId = surrData(aJumppointEndings(k)).areaId Then
                            'this ending is in the area, we have to search for the end not in the area
                            found = True
                        End If
                    Next
                    If Not found Then
                        'we found a surrounding data index of a starting area, which is not in the area too
                        iminStartReferenceIndex = dataIndex
                        Exit For
                    End If
                Next

                'searching for a closing jumppoint which should not be in the area
                For Each closeIndex As Integer In aJumppointEndings
                    Dim found As Boolean = False
                    'search for the end not in the area
                    For i As Integer = 0 To aJumppointBeginnings.Count - 1
                        If found Then Exit For
                        'if the start is in the area we go on
                        If surrData(closeIndex).areaId = surrData(aJumppointBeginnings(i)).areaId Then
                            found = True
                        End If
                    Next
                    If Not found Then
                        'we found a closing area not in the area, we use the index 
                        imaxEndReferenceIndex = closeIndex
                        Exit For
                    End If
                Next


                '1) check on starts not in the area:
                '[   <---->  [      <--->      <--->   ]       ]
                '                   
                '2)check starting with endings not in the area:
                '        ]  <---->  ]  <--->' .......> whatever is selected now always starts at the last areas end 
                '            <--->  
                'Note: starts not belonging in the area were handled before! So if one of these endings has its matching 
                'start inner or outer this area we don't care
                If (imaxEndReferenceIndex <> -1) AndAlso (iminStartReferenceIndex <> -1) Then
                    ' Example: an ending of area 7 at index 1 and an unmatched start of area 9
                    ' at index 3 give 1 < 3, so the selection ends at the end of area 7 minus
                    ' one character. With the start first, it ends where area 9 begins,
                    ' leaving area 9 outside.
                    If (imaxEndReferenceIndex < iminStartReferenceIndex) Then
                        'case 1), where the selection starts outer or inner an area, which is not jet closed!
                        Me.SelectionEnd = Me.GetArea(surrData(imaxEndReferenceIndex).areaId).EndPosition
                        If surrData(imaxEndReferenceIndex).type = TalleRia.Interop.SmIaInternalTI.SurroundingType.JumppointEnding Then
                            Me.Selection.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)

                        End If
                    Else
                        'case 2), where the selection ends inner an area, which is not started jet
                        Me.SelectionEnd = Me.GetArea(surrData(iminStartReferenceIndex).areaId).StartPosition
                    End If
                ElseIf (imaxEndReferenceIndex <> -1) Then
                    Me.SelectionEnd = Me.GetArea(surrData(imaxEndReferenceIndex).areaId).EndPosition
                    If surrData(imaxEndReferenceIndex).type = TalleRia.Interop.SmIaInternalTI.SurroundingType.JumppointEnding Then
                        Me.Selection.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
                    End If
                ElseIf (iminStartReferenceIndex <> -1) Then
                    Me.SelectionEnd = Me.GetArea(surrData(iminStartReferenceIndex).areaId).StartPosition
                End If
            End If

        Catch ex As Exception
            SmIaWordDocumentLog.Trace("InternalWordSelection", "AdjustSelectionForJumpPoints", ex.ToString, SmIaErrorLevel.Error)
            Throw
        Finally
            oLog.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Selects rng without activating the window. In print layout the active pane first
    ''' switches to the header, footer or main document view that matches the range's story
    ''' type; other story types leave the view as it is. The selection is set only when it
    ''' differs from rng, and the range is then scrolled into view.
    ''' </summary>
    Friend Sub SelectNoActivate(ByVal rng As Microsoft.Office.Interop.Word.Range)

        If Me.mWordDoc.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView Then
            Select Case rng.StoryType
                Case Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekMainDocument
                Case Microsoft.Office.Interop.Word.WdStoryType.wdEvenPagesFooterStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekEvenPagesFooter
                Case Microsoft.Office.Interop.Word.WdStoryType.wdPrimaryFooterStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekPrimaryFooter
                Case Microsoft.Office.Interop.Word.WdStoryType.wdEvenPagesHeaderStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekEvenPagesHeader
                Case Microsoft.Office.Interop.Word.WdStoryType.wdPrimaryHeaderStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekPrimaryHeader
                Case Microsoft.Office.Interop.Word.WdStoryType.wdFirstPageFooterStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekFirstPageFooter
                Case Microsoft.Office.Interop.Word.WdStoryType.wdFirstPageHeaderStory
                    mWordDoc.ActiveWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekFirstPageHeader
            End Select
        End If

        If Not rng.IsEqual(mWordDoc.ActiveWindow.Selection.Range) Then
            mWordDoc.ActiveWindow.Selection.SetRange(rng.Start, rng.End)
        End If

        mWordDoc.ActiveWindow.ScrollIntoView(rng, False)
    End Sub

    Friend ReadOnly Property Initializing() As Boolean
        Get
            Return m_bInitializing
        End Get
    End Property

    Friend ReadOnly Property Selection() As Microsoft.Office.Interop.Word.Selection
        Get
            Return mWordDoc.ActiveWindow.Selection
        End Get
    End Property

    ''' <summary>
    ''' If reading the selection throws, the document is activated and the read is tried once
    ''' more; a second failure propagates.
    ''' </summary>
    Friend ReadOnly Property SelectionRange() As Microsoft.Office.Interop.Word.Range
        Get
            Try
                Return mWordDoc.ActiveWindow.Selection.Range
            Catch ex As Exception
                Log(SmIaErrorLevel.Error, "Exception occured in SelectionRange (retrying after setting document active): " & ex.ToString)
                mWordDoc.Activate()
                Return mWordDoc.ActiveWindow.Selection.Range
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting selects from the new start to the current end through SelectNoActivate and logs
    ''' a warning.
    ''' </summary>
    Protected Overrides Property SelectionStart() As Integer
        Get
            Return Me.SelectionRange.Start
        End Get
        Set(ByVal Value As Integer)
            ' --> AV: workaround for 368= no assertion if lenth == 0
            Log(SmIaErrorLevel.Warning, "Setting selection via SmIaWordDocument.SelectionStart could be dangerous! Please check why this is called and eventually remove this log line.")
            Me.SelectNoActivate(Me.GetRange(Value, Me.SelectionRange.End))
        End Set
    End Property

    ''' <summary>
    ''' Setting selects from the current start to the new end through SelectNoActivate and logs
    ''' a warning.
    ''' </summary>
    Protected Overrides Property SelectionEnd() As Integer
        Get
            ' --> AV: workaround for 368= no assertion if lenth == 0
            Return Me.SelectionRange.End
        End Get
        Set(ByVal Value As Integer)
            ' --> AV: workaround for 368= no assertion if lenth == 0
            Log(SmIaErrorLevel.Warning, "Setting selection via SmIaWordDocument.SelectionEnd could be dangerous! Please check why this is called and eventually remove this log line.")
            Me.SelectNoActivate(Me.GetRange(Me.SelectionRange.Start, Value))
        End Set
    End Property

    ''' <summary>
    ''' True while HideArea has stored content for the id and ShowArea has not yet consumed it.
    ''' </summary>
    Public Function IsAreaHidden(ByVal areaId As Integer) As Boolean
        If m_oHiddenAreas Is Nothing Then
            Return False
        Else
            Return m_oHiddenAreas.ContainsKey(areaId)
        End If
    End Function

    ''' <summary>
    ''' Saves the range's content, through SaveRangeToMemory and therefore the clipboard, under
    ''' the area id the first time HideArea is called for that id; the range itself is not
    ''' changed here.
    ''' </summary>
    Public Sub HideArea(ByVal rng As Microsoft.Office.Interop.Word.Range, ByVal id As Integer, ByVal bmk As String)
        If Not Me.IsAreaHidden(id) Then
            Dim data As RangeDataElement

            data = Me.SaveRangeToMemory(rng)

            Log(SmIaErrorLevel.Info, "SaveRangeToMemory: " & id)

            Dim oHiddenArea As New HiddenArea(id, bmk, data)

            m_oHiddenAreas.Add(id, oHiddenArea)
        End If
    End Sub

    ''' <summary>
    ''' Writes the stored content back into rng with LoadRangeFromMemory and then forgets it; an
    ''' id with nothing stored leaves rng untouched.
    ''' </summary>
    Public Sub ShowArea(ByVal rng As Microsoft.Office.Interop.Word.Range, ByVal id As Integer)

        If Me.IsAreaHidden(id) Then
            Dim data As RangeDataElement = CType(m_oHiddenAreas.Item(id), HiddenArea).RangeData

            Me.LoadRangeFromMemory(rng, data, False, False)

            Log(SmIaErrorLevel.Info, "LoadRangeFromMemory: " & id)

            m_oHiddenAreas.Remove(id)
        End If
    End Sub

    ''' <summary>The main story range start..end, read without hidden text and field codes.</summary>
    Friend Function GetRange(ByVal iStart As Integer, ByVal iEnd As Integer) As Microsoft.Office.Interop.Word.Range
        Dim oRng As Microsoft.Office.Interop.Word.Range = mWordDoc.Range(iStart, iEnd)
        WordHelper.PrepareRange(oRng)
        Return oRng
    End Function

    ''' <summary>The bookmark of that name; throws when the document has none.</summary>
    Friend Function GetBmk(ByVal name As String) As Microsoft.Office.Interop.Word.Bookmark
        Return mWordDoc.Bookmarks.Item(name)
    End Function

    ''' <summary>
    ''' Counterpart of SaveRangeToMemory: pastes DocData over oRange through the clipboard and
    ''' adds the bookmarks of MetaData at their offsets from the range start. The user's clipboard
    ''' is put back when bRestoreClipboard is set; the loaded areas get new ids when
    ''' bSynchronizeAreas is set.
    ''' </summary>
    Friend Sub LoadRangeFromMemory(ByVal oRange As Microsoft.Office.Interop.Word.Range, ByVal data As RangeDataElement, ByVal bRestoreClipboard As Boolean, ByVal bSynchronizeAreas As Boolean)
        Dim savedDataObject As System.Windows.Forms.IDataObject = Nothing
        If bRestoreClipboard Then
            savedDataObject = DataObjectSerializer.DataObjectFromClipboard()
        End If
        Dim startPos As Integer = oRange.Start
        If data.DocData Is Nothing Then
            oRange.Text = ""
        Else
            DataObjectSerializer.DataObjectToClipboard(New System.Windows.Forms.DataObject(System.Windows.Forms.DataFormats.Rtf, data.DocData))
            oRange.Paste()
        End If
        If data.MetaData IsNot Nothing Then
            For Each bmkInfo As BookmarkInfo In data.MetaData
                If bmkInfo IsNot Nothing Then
                    mWordDoc.Bookmarks.Add(bmkInfo.Name, GetRange(startPos + bmkInfo.Start, startPos + bmkInfo.End))
                End If
            Next
        End If
        If bSynchronizeAreas Then
            Me.SynchronizeAreaBookmarks(oRange, True)
        End If
        If savedDataObject IsNot Nothing Then
            DataObjectSerializer.DataObjectToClipboard(savedDataObject)
        End If
    End Sub

    ''' <summary>Splits a dictation area around the areas now inside it (positions are only logged).</summary>
    Private Function SimpleAreaSplit(ByVal oArea As WordArea, ByVal ParamArray positions() As Integer) As ISplitInfo
        Log(SmIaErrorLevel.Info, "SimpleAreaSplit " & oArea.Id & " at " & String.Join(",", positions))
        Return CType(oArea, WordDictationArea).DoSplit(Nothing)
    End Function

    ''' <summary>
    ''' The attribute fields in oRng (the whole document for Nothing), keyed by the bookmark name
    ''' that their packed string starts with; with oAreas only those of its areas.
    ''' </summary>
    Private Function GetAreaAttributeFields(ByVal oRng As Microsoft.Office.Interop.Word.Range, ByVal oAreas As System.Collections.Hashtable) As System.Collections.Hashtable
        Dim oResult As New System.Collections.Hashtable
        If oRng Is Nothing Then
            oRng = mWordDoc.Range()
        End If
        For Each oFld As Microsoft.Office.Interop.Word.Field In oRng.Fields
            Dim sName As String = GetEncodedAttributeString(oFld).Split(";"c)(0)
            If New WordArea.AreaBookmarkName(sName).Valid AndAlso (oAreas Is Nothing OrElse oAreas.ContainsKey(sName)) Then
                oResult(sName) = oFld
            End If
        Next
        Return oResult
    End Function

    ''' <summary>Writes the area attributes into fields and the format strings and last area id into properties.</summary>
    Private Sub PrepareSave()
        Dim oFields As System.Collections.Hashtable = GetAreaAttributeFields(Nothing, Nothing)
        For Each oArea As WordArea In Me.AllAreas
            PersistAreaAttributes(oArea, oFields)
        Next
        SaveFormatString()
        Me.LastAreaId = Me.areaIdCounter
    End Sub

End Class
