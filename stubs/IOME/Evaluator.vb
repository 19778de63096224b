' Stand-in for the server's method evaluator IOME.Evaluator, written from its callers in src/ApplyItem.vb
' (CompileMethod; ExecuteMethodByCacheXML). It compiles and runs Method code of the types whose
' compiler runs here: C# ("C#"), through System.CodeDom's CSharpCodeProvider (Mono's mcs). VB has no compiler
' under Mono, so it is not supported.
' Method code convention: the code is the body of a C# method `Item methodCode()` of a class derived from
' Aras.IOM.Item, so `this` is the request Item (the first <Item> of inDom, worked on in place, with the
' evaluator's IServerConnection), this.getInnovator() gives an Innovator, and the code returns an Item.
' Usings: System, System.Xml, Aras.IOM. References: System, System.Xml, IOM and the assembly of the server
' connection, so the code reaches the server's public classes (e.g. Aras.Server.Core.Log).
' The result goes into outDom as the server's answer: /Envelope/Body/Result holding the returned item(s),
' the Fault when the returned Item is an error, an empty Result when the code returns null.
' Compile errors throw an Exception listing them (lines counted in the method code); an exception thrown by
' the code reaches the caller as the InnerException of a TargetInvocationException.
' Compiled classes are kept per method id and checksum for the life of the process.
Imports System.CodeDom.Compiler
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Text
Imports System.Xml

Namespace IOME

    Public Class Evaluator
        Private Const ClassName As String = "IOMEMethods.MethodItem"
        Private Shared ReadOnly compiled As New Dictionary(Of String, KeyValuePair(Of String, Type))
        Private Shared ReadOnly compileLock As New Object()
        Private ReadOnly serverConnection As Aras.IOM.IServerConnection

        Public Sub New(ByVal serverConnection As Aras.IOM.IServerConnection)
            Me.serverConnection = serverConnection
        End Sub

        Public Function MethodTypeSupported(ByVal methodType As String) As Boolean
            Return String.Equals(methodType, "C#", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Sub DoCompile(ByVal methodId As String, ByVal code As String, ByVal lastModified As DateTime, ByVal methodType As String, ByVal checksum As String)
            methodClass(methodId, code, methodType, checksum)
        End Sub

        Public Sub DoEval(ByVal methodId As String, ByVal code As String, ByVal lastModified As DateTime, ByVal methodType As String, ByVal checksum As String, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
            Dim t As Type = methodClass(methodId, code, methodType, checksum)
            Dim request As Aras.IOM.Item = CType(Activator.CreateInstance(t, New Object() {serverConnection}), Aras.IOM.Item)
            request.setDom(inDom, CType(inDom.SelectSingleNode("//Item"), XmlElement))
            Dim result As Aras.IOM.Item = CType(t.GetMethod("methodCode").Invoke(request, Nothing), Aras.IOM.Item)
            writeResult(result, outDom)
        End Sub

        Private Function methodClass(ByVal methodId As String, ByVal code As String, ByVal methodType As String, ByVal checksum As String) As Type
            If Not MethodTypeSupported(methodType) Then Throw New NotSupportedException("Method type " & methodType & " is not supported.")
            SyncLock compileLock
                Dim known As KeyValuePair(Of String, Type) = Nothing
                If compiled.TryGetValue(methodId, known) AndAlso known.Key = checksum Then Return known.Value
                Dim t As Type = compile(code, serverConnection.GetType().Assembly.Location)
                compiled(methodId) = New KeyValuePair(Of String, Type)(checksum, t)
                Return t
            End SyncLock
        End Function

        Private Shared Function compile(ByVal code As String, ByVal serverAssembly As String) As Type
            Dim source As String = String.Join(vbLf, New String() { _
                "using System;", "using System.Xml;", "using Aras.IOM;", _
                "namespace IOMEMethods {", "public class MethodItem : Item {", _
                "public MethodItem(IServerConnection serverConnection) : base(serverConnection) {}", _
                "public Item methodCode() {", "#line 1", code, "#line default", "}", "}", "}"})
            Using provider As New Microsoft.CSharp.CSharpCodeProvider()
                Dim parameters As New CompilerParameters()
                parameters.GenerateInMemory = True
                parameters.ReferencedAssemblies.Add("System.dll")
                parameters.ReferencedAssemblies.Add("System.Xml.dll")
                parameters.ReferencedAssemblies.Add(GetType(Aras.IOM.Item).Assembly.Location)
                parameters.ReferencedAssemblies.Add(serverAssembly)
                Dim results As CompilerResults = provider.CompileAssemblyFromSource(parameters, source)
                Dim errors As New StringBuilder()
                For Each e As CompilerError In results.Errors
                    If Not e.IsWarning Then errors.AppendLine("Line " & e.Line & ": error " & e.ErrorNumber & ": " & e.ErrorText)
                Next
                If errors.Length > 0 Then Throw New Exception("The method code does not compile:" & vbCrLf & errors.ToString())
                Return results.CompiledAssembly.GetType(ClassName, True)
            End Using
        End Function

        Private Shared Sub writeResult(ByVal result As Aras.IOM.Item, ByVal outDom As XmlDocument)
            If result IsNot Nothing AndAlso (result.isError() OrElse isEnvelopeWithoutResult(result.dom)) Then
                outDom.LoadXml(result.dom.OuterXml)
                Return
            End If
            ' The envelope as the server's XML.MakeBorders builds it.
            outDom.RemoveAll()
            Dim envelope As XmlElement = CType(outDom.AppendChild(outDom.CreateElement("Envelope")), XmlElement)
            envelope.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")
            Dim target As XmlNode = envelope.AppendChild(outDom.CreateElement("Body")).AppendChild(outDom.CreateElement("Result"))
            If result Is Nothing Then Return
            If result.node IsNot Nothing Then
                target.AppendChild(outDom.ImportNode(result.node, True))
                Return
            End If
            Dim items As XmlNode = result.dom.SelectSingleNode("/Envelope/Body/Result")
            If items Is Nothing Then items = result.dom.DocumentElement
            If items Is Nothing Then Return
            If items.Name = "Result" Then
                For Each n As XmlNode In items.ChildNodes
                    target.AppendChild(outDom.ImportNode(n, True))
                Next
            Else
                target.AppendChild(outDom.ImportNode(items, True))
            End If
        End Sub

        ' Another answer of the server (e.g. of ApplySQL) is handed on as it is.
        Private Shared Function isEnvelopeWithoutResult(ByVal dom As XmlDocument) As Boolean
            Return dom.DocumentElement IsNot Nothing AndAlso dom.DocumentElement.Name = "Envelope" _
                AndAlso dom.SelectSingleNode("/Envelope/Body/Result") Is Nothing
        End Function
    End Class

End Namespace
