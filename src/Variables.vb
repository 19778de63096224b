Option Strict Off
Option Explicit On 
Imports System.Security.Cryptography
Imports System.Collections
Imports System.Web


Public Class Variables
    Inherits CCProxy

    Private ArasUSERID As String
    Private ArasAUTHUSERID As String
    Private ArasUSER As String
    Private ArasUSERPwd As String
    Private ArasSessionID As String
    Private ArasUserIPAddr As String
    Private ArasUserIdentityList As String

    'Map of userId to identity list
    Public ArasUserIndentityDict As New Hashtable()

    Public ArasRunAsArray As String()()

    ' Let's initialize variables we need to deal with user information
    Public Sub New(ByRef CCO As CallContext)
        MyBase.New(CCO)

        ' Now let's initialize the variables
        ArasUSERID = CCO.Session("arasUSERID")
        ArasAUTHUSERID = CCO.Session("arasAUTHUSERID")
        ArasUSER = CCO.Session("arasUSER")
        ArasUSERPwd = CCO.Session("arasPWD")
        ArasSessionID = CCO.Session("arasSESSID")
        ArasUserIPAddr = CCO.Request.ServerVariables("REMOTE_ADDR")

        ' Let's get the list of identities
        ArasUserIdentityList = CCO.Session("identityList")

        ReDim Me.ArasRunAsArray(0)

        ' Let's initialize ArasRunAsArray if initially we are not logged in under some other login
        If Not IsNothing(ArasUSER) Then
            ArasRunAsArray(0) = New String() {ArasUSER, ArasUSERPwd, "1"}
        End If

        ' Let's initialize dictionary that contains map of userId->identityList
        If Not IsNothing(ArasUSERID) And Not IsNothing(ArasUserIdentityList) Then
            ArasUserIndentityDict.Add(ArasUSERID, ArasUserIdentityList)
        End If

    End Sub

    ' Get User ID for the user
    Public Function GetUserID() As String
        Return ArasUSERID
    End Function

    ' Get Auth User ID for the user
    Public Function GetAuthUserID() As String
        Return ArasAUTHUSERID
    End Function

    ' Return the Login Name for the user
    Public Function GetLoginName() As String
        Dim Result As String = ArasUSER
        Return Result
    End Function

    ' Return the user IP Address (which machine)
    Public Function GetUserIPAddr() As String
        Dim result As String = ArasUserIPAddr
        Return result
    End Function

    ' Return password for the user
    Public Function GetUserPassword() As String
        Dim result As String = ArasUSERPwd
        Return result
    End Function

    ' Set Auth User ID for the user
    Public Sub SetAuthUserID(ByRef value As String)
        ArasAUTHUSERID = value
        CCO.Session("arasAUTHUSERID") = value
    End Sub

    ' Get the Run-As User ID for the user
    Public Function GetRunAsUserID() As String
        Dim typ As String
        typ = ArasRunAsArray(ArasRunAsArray.GetUpperBound(0))(2)
        If typ = "0" Then
            Return CCO.Session("arasAUTHUSERID")
        Else
            Return ArasUSERID
        End If
    End Function

    Public Function IsImpersonate() As Boolean
        Dim typ As String
        typ = ArasRunAsArray(ArasRunAsArray.GetUpperBound(0))(2)
        If typ = "0" Then
            IsImpersonate = False
        Else
            IsImpersonate = True
        End If
    End Function

    ' Authenticate the user by login name and password
    Public Function SetUserInfo(ByRef loginName As String, ByRef password As String, ByVal checkIfLogonEnabled As Boolean) As Boolean
        ' Let's initialize variables we need to deal with user information
        SetUserInfo = False
        Dim arasQuery As String
        If IsNothing(loginName) Or IsNothing(password) Or IsNothing(checkIfLogonEnabled) Then Return SetUserInfo
        Dim CurrentDB As InnovatorDatabase = InnDatabase
        Dim rs As InnovatorDataSet
        arasQuery = " SELECT id " & " FROM " & CCO.DB.tblUser & " WHERE login_name='" & Replace(loginName, "'", "''") & "' "
        If checkIfLogonEnabled = True Then
            arasQuery = arasQuery & " AND password='" & Replace(password, "'", "''") & "' " & " AND logon_enabled='1'"
        End If
        rs = CurrentDB.ExecuteSelect(arasQuery)

        If Not (rs.Eof) Then
            ArasUSERID = rs("id")
            ArasUSER = loginName
            ArasUSERPwd = password
            ArasUserIdentityList = GetIdentityListForUser(ArasUSERID)

            CCO.Session("arasUSERID") = ArasUSERID
            CCO.Session("arasUSER") = ArasUSER
            CCO.Session("arasPWD") = ArasUSERPwd
            CCO.Session("identityList") = ArasUserIdentityList

            If ArasUserIdentityList = "" Then
                SendErrorAndStop("Alert", 1, loginName + " does not belong to any Identity")
            End If

            ' Let's initialize ArasRunAsArray if initially we are not logged in under some other login
            If UBound(ArasRunAsArray) = 0 Then
                ArasRunAsArray(0) = New String() {loginName, password, "1"}
            End If
            SetUserInfo = True
        End If
        rs.Close()
        rs = Nothing
        CurrentDB = Nothing
    End Function


End Class
