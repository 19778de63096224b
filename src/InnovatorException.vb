' Holds an error's number, message and actor, both combined into the exception message and kept in
' public fields.
Option Strict On
Option Explicit On 

Public Class InnovatorException
    Inherits Exception

    Public faultstring As String
    Public faultcode As Long
    Public faultactor As String
    Public detail As String

    Public Sub New(ByVal errorActor As String, ByVal errorNumber As Long, ByVal errorMessage As String)
        ' For example, actor "Server", number 5 and message "Denied" give "InnovatorException:
        ' Server 5 Denied".
        MyBase.New("InnovatorException: " & errorActor & " " & CStr(errorNumber) & " " & errorMessage)

        faultstring = "InnovatorException"
        faultcode = errorNumber
        ' Holds the stack trace at construction; errorActor appears only in the base message.
        faultactor = Environment.StackTrace()
        detail = errorMessage
    End Sub
End Class
