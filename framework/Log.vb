' Errors and logging: the error levels, the editor's exception, and a plain log file that every
' TextDocumentLog scope writes its entry, its traces and its exit to.
Imports System.IO

Namespace TalleRia.InterActive.Internal

    Public Enum SmIaErrorLevel
        Verbose = 0
        Debug = 1
        Trace = 2
        Normal = 3
        Info = 4
        SmIaInformation = Info
        Warning = 5
        [Error] = 6
        SmIaError = [Error]
        Exception = 7
    End Enum

    ''' <summary>The editor's exception; the number, if given, becomes its HResult.</summary>
    <Serializable()> _
    Public Class IaException
        Inherits ApplicationException

        Public Sub New(ByVal errorCode As Integer)
            Me.New(errorCode, String.Format("Editor error 0x{0:X8}", errorCode))
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal errorCode As Integer, ByVal message As String)
            MyBase.New(message)
            Me.HResult = errorCode
        End Sub
    End Class

    ''' <summary>Where the log file lies: the temp folder until ConfigureLogger names another.</summary>
    Public NotInheritable Class SmIaTrace
        Private Const c_sLogFileName As String = "SmIaWordDocument.log"
        Private Shared ms_sLogFolder As String = Path.GetTempPath()

        Public Shared Function GetLogFilePath() As String
            Return Path.Combine(ms_sLogFolder, c_sLogFileName)
        End Function

        ''' <summary>Logs into the folder of assemblyPath (a folder or a file in it) when it exists.</summary>
        Public Shared Sub ConfigureLogger(ByVal assemblyPath As String)
            If String.IsNullOrEmpty(assemblyPath) Then Return
            Dim sFolder As String = assemblyPath
            If Not Directory.Exists(sFolder) Then
                sFolder = Path.GetDirectoryName(assemblyPath)
            End If
            If Not String.IsNullOrEmpty(sFolder) AndAlso Directory.Exists(sFolder) Then
                ms_sLogFolder = sFolder
            End If
        End Sub
    End Class

End Namespace

Namespace TalleRia.Internal.Log

    ''' <summary>Appends lines to the log file that SmIaTrace names.</summary>
    Public NotInheritable Class LogFile
        Public Shared Sub Write(ByVal level As TalleRia.InterActive.Internal.SmIaErrorLevel, ByVal source As String, ByVal text As String)
            Dim sLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-9} {2}: {3}{4}", DateTime.Now, level, source, text, Environment.NewLine)
            File.AppendAllText(TalleRia.InterActive.Internal.SmIaTrace.GetLogFilePath(), sLine)
        End Sub
    End Class

End Namespace

Namespace TalleRia.InterActive.Editor.Internal

    ''' <summary>
    ''' A method scope in the log: the constructor writes the entry with its parameters, Dispose
    ''' the exit. The shared members write single lines.
    ''' </summary>
    Public Class TextDocumentLog
        Implements IDisposable

        Private ReadOnly m_sSource As String
        Private m_bDisposed As Boolean

        Public Sub New(ByVal moduleName As String, ByVal className As String, ByVal method As String, ByVal ParamArray paramList() As Object)
            m_sSource = moduleName & "." & className & "." & method
            TalleRia.Internal.Log.LogFile.Write(TalleRia.InterActive.Internal.SmIaErrorLevel.Trace, m_sSource, "ENTER" & FormatParams(paramList))
        End Sub

        Public Shared Sub MethodTrace(ByVal moduleName As String, ByVal className As String, ByVal method As String, ByVal ParamArray paramList() As Object)
            TalleRia.Internal.Log.LogFile.Write(TalleRia.InterActive.Internal.SmIaErrorLevel.Trace, moduleName & "." & className & "." & method, FormatParams(paramList))
        End Sub

        Public Shared Sub Trace(ByVal moduleName As String, ByVal method As String, ByVal text As String, ByVal level As TalleRia.InterActive.Internal.SmIaErrorLevel)
            TalleRia.Internal.Log.LogFile.Write(level, moduleName & "." & method, text)
        End Sub

        Private Shared Function FormatParams(ByVal paramList() As Object) As String
            If paramList Is Nothing OrElse paramList.Length = 0 Then Return ""
            Dim aParts(paramList.Length - 1) As String
            For i As Integer = 0 To paramList.Length - 1
                aParts(i) = If(paramList(i) Is Nothing, "Nothing", paramList(i).ToString())
            Next
            Return "(" & String.Join(", ", aParts) & ")"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_bDisposed Then
                m_bDisposed = True
                TalleRia.Internal.Log.LogFile.Write(TalleRia.InterActive.Internal.SmIaErrorLevel.Trace, m_sSource, "EXIT")
            End If
        End Sub
    End Class

End Namespace
