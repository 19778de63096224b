#Region " Imports "

Imports System
Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpContext
Imports Aras.Innovator

#End Region

''' <summary>
''' A Log class, exposed to code written in IOM
''' </summary>
Public Class Log
    Private parentInnovator As IOM.Innovator = Nothing
    Private logWriterInstance As LogWriter = Nothing

    ''' <summary>
    ''' Create Log object, given a Innovator object and (optional) log session name
    ''' </summary>
    ''' <param name="anInnovator">The Innovator object</param>
    ''' <param name="aLoggingSessionName">The name of the LoggingSession to use.</param>
    Public Sub New(ByRef anInnovator As IOM.Innovator, ByVal aLoggingSessionName As String)
        parentInnovator = anInnovator

        'Deal with the case where no logging session name is given,
        'e.g. when the method parameter is Nothing
        If IsNothing(aLoggingSessionName) Then Return
        'Get the logging session
        Dim loggingSearch As IOM.Item = parentInnovator.newItem("LoggingSession", "get")
        loggingSearch.setProperty("sessionname", aLoggingSessionName, "eq")
        Dim loggingSession As IOM.Item = loggingSearch.apply()

        If loggingSession.isError Then
            Throw New InnovatorException("Alert", 1, "Failed to get LoggingSession """ & aLoggingSessionName & """: " & loggingSession.getErrorDetail)
        End If
        Dim outputDevice As String = loggingSession.getProperty("outputdevice")
        If (outputDevice = "Innovator") Then
            logWriterInstance = New InnovatorLogWriter(parentInnovator, loggingSession)
        ElseIf (outputDevice = "Log File") Then
            logWriterInstance = New FileLogWriter(parentInnovator, loggingSession)
        Else
            Throw New InnovatorException("Alert", 1, "Output Device """ & outputDevice & """ is not supported." & vbNewLine & "The only supported devices are ""Innovator"" and ""Log File""")
        End If

    End Sub

    'Worker function
    Private Sub Internal_LogWriter(ByVal method_name As String, ByVal message As String, ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByVal exception_type As String, ByVal exception_message As String, ByVal sql As String)
        Dim inDomString As String = Nothing
        Dim outDomString As String = Nothing
        If Not IsNothing(inDom) Then
            inDomString = inDom.OuterXml
        End If
        If Not IsNothing(outDom) Then
            outDomString = outDom.OuterXml
        End If
        If Not IsNothing(logWriterInstance) Then
            logWriterInstance.Write(DateTime.Now, method_name, message, inDomString, outDomString, exception_type, exception_message, sql)
        End If
    End Sub

    ''' <summary>
    ''' Log an 'message' event.
    ''' </summary>
    ''' <param name="methodName">The method name that is generating the log info</param>
    ''' <param name="message">The message to log</param>
    Public Sub LogMessage(ByVal methodName As String, ByVal message As String, ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Internal_LogWriter(methodName, message, inDom, outDom, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Log an exception event on the engine (e.g. not in a method)
    ''' </summary>
    ''' <param name="methodName">The method name that is generating the exception info</param>
    ''' <param name="exceptionType">The type of exception. e.g the .NET Type, so System.Exception</param>
    ''' <param name="exceptionMessage">The exception message</param>
    Public Sub LogException(ByVal methodName As String, ByVal exceptionType As String, ByVal exceptionMessage As String)
        Internal_LogWriter(methodName, Nothing, Nothing, Nothing, exceptionType, exceptionMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Log SQL Executed in an Innovator method
    ''' </summary>
    ''' <param name="methodName">The method name this SQL is being generated in</param>
    ''' <param name="SQL">The SQL Statment</param>
    Public Sub LogSQL(ByVal methodName As String, ByVal SQL As String)
        Internal_LogWriter(methodName, Nothing, Nothing, Nothing, Nothing, Nothing, SQL)
    End Sub

End Class

''' <summary>
''' Base class from which Log Writers inherit
''' </summary>
Public MustInherit Class LogWriter
    Protected parentInnovator As IOM.Innovator
    ''' <summary>
    ''' Write the log writer
    ''' </summary>
    ''' <param name="dt">The time and date the input parameters came in</param>
    ''' <param name="method_name">The method_name. This could be the "Work"Method, "Engine" (or some other way to specify events not from mehtods)</param>
    ''' <param name="message">The log message</param>
    ''' <param name="inDomXml">includes the user session and the input for the given method</param>
    ''' <param name="outDomXml">includes the output for the given method (if any)</param>
    ''' <param name="exception_type">The .NET name of the exception encounterd</param>
    ''' <param name="exception_message">The (.NET) message generated by the exception</param>
    ''' <param name="sql">A SQL string</param>
    Public MustOverride Sub Write(ByRef dt As DateTime, ByVal method_name As String, ByVal message As String, ByVal inDomXml As String, ByVal outDomXml As String, ByVal exception_type As String, ByVal exception_message As String, ByVal sql As String)
    Protected Sub New(ByRef aParentInnovator As IOM.Innovator, ByRef loggingSession As IOM.Item)
        parentInnovator = aParentInnovator
    End Sub
End Class

''' <summary>
''' Log to an Innovator log table
''' </summary>
''' <remarks>Logging to the Innovator can be thought of as logging to some entity</remarks>
Public Class InnovatorLogWriter

    Inherits LogWriter
    ''' <summary>
    ''' Create a new logger of the ActiveInnovator flavor
    ''' </summary>
    ''' <param name="aParentInnovator">the parent Innovator being used</param>
    ''' <param name="loggingSession">The LoggingSession Item being used. It has the task specific information that this log writer will need to be set up with</param>
    Public Sub New(ByRef aParentInnovator As IOM.Innovator, ByRef loggingSession As IOM.Item)
        MyBase.New(aParentInnovator, loggingSession)
    End Sub

    Public Overrides Sub Write(ByRef dt As DateTime, ByVal method_name As String, ByVal message As String, ByVal inDomXml As String, ByVal outDomXml As String, ByVal exception_type As String, ByVal exception_message As String, ByVal sql As String)
        Dim logMsg As IOM.Item
        logMsg = parentInnovator.newItem("LogMessage", "add")
        logMsg.setProperty("date_time", ModuleParseToDate.parseFromDate(dt, Nothing))
        logMsg.setProperty("method_name", method_name)
        logMsg.setProperty("message", message)
        logMsg.setProperty("indom", inDomXml)
        logMsg.setProperty("outdom", outDomXml)
        logMsg.setProperty("exception_type", exception_type)
        logMsg.setProperty("exception_message", exception_message)
        logMsg.setProperty("sql", sql)
        logMsg.apply()

    End Sub

End Class

''' <summary>
''' Log to a file on disk.
''' </summary>
Public Class FileLogWriter
    Inherits LogWriter

    Private LogFilePath As String
    Private Append2Log As Boolean

    ''' <summary>
    ''' Create a new logger of the "file" flavor
    ''' </summary>
    ''' <param name="aParentInnovator">the parent Innovator being used</param>
    ''' <param name="loggingSession">The LoggingSession Item being used. It has the task specific information that this log writer will need to be set up with</param>
    Public Sub New(ByRef aParentInnovator As IOM.Innovator, ByRef loggingSession As IOM.Item)
        MyBase.New(aParentInnovator, loggingSession)

        Dim FileName As String
        FileName = loggingSession.getProperty("log_files")

        If Not IsFileNameIsValid(FileName) Then
            Throw New InnovatorException("Alert", 1, "LoggingSession """ & FileName & """ is corrupted: log_files is empty")
        Else
            LogFilePath = BuildFilePath(ReplaceBadSymbols(FileName))
            Append2Log = (loggingSession.getProperty("append_log") = "1")
        End If
    End Sub

    Private Function ReplaceBadSymbols(ByVal FileName As String) As String
        Dim Result As String = FileName
        If IsNothing(Result) Then
            Result = ""
        End If
        Result = Result.Replace("\", "")
        Result = Result.Replace("/", "")
        Return Result
    End Function

    Private Function IsFileNameIsValid(ByVal FileName As String) As Boolean
        Dim TmpFileName As String = ReplaceBadSymbols(FileName).Trim
        Return Not ((TmpFileName = ""))
    End Function

    Private Function BuildFilePath(ByVal FileName As String) As String
        Dim ContextHttp As System.Web.HttpContext = System.Web.HttpContext.Current
        With ContextHttp.Server
            Dim ResultDirectory As String = .MapPath("Logs")
            If Not System.IO.Directory.Exists(ResultDirectory) Then
                System.IO.Directory.CreateDirectory(ResultDirectory)
            End If
            Return System.IO.Path.Combine(ResultDirectory, FileName)
        End With
    End Function

    Public Overrides Sub Write(ByRef dt As DateTime, ByVal method_name As String, ByVal message As String, ByVal inDomXml As String, ByVal outDomXml As String, ByVal exception_type As String, ByVal exception_message As String, ByVal sql As String)
        Dim logStr As String
        logStr = "date/time        : " & dt.ToString & vbNewLine & _
        "method_name      : " & method_name & vbNewLine & _
        "message          : " & message & vbNewLine & _
        "indom            : " & inDomXml & vbNewLine & _
        "outdom           : " & outDomXml & vbNewLine & _
        "exception_type   : " & exception_type & vbNewLine & _
        "exception_message: " & exception_message & vbNewLine & _
        "sql              : " & sql & vbNewLine & _
        "-----------------" & vbNewLine

        ' create writer
        Dim sw As StreamWriter = New StreamWriter(LogFilePath, Append2Log)

        'Write the log info
        Try
            sw.Write(logStr)
            sw.Flush()
        Finally
            sw.Close()
        End Try
        sw = Nothing
    End Sub

End Class
