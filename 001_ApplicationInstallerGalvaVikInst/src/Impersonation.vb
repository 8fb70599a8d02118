' Switches the current thread to run as another Windows account and back again.
' impersonateValidUser logs the account on, duplicates the token at impersonation level and starts
' impersonating, keeping the resulting context in a field. undoImpersonation reverts through that
' same context, so it must be called after a successful impersonateValidUser on the same instance.
Option Strict off
Option Explicit On

Imports System.Security.Principal
Imports System.Runtime.InteropServices

Public Class Impersonation
    Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As [String], _
        ByVal lpszDomain As [String], ByVal lpszPassword As [String], _
        ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, _
        ByRef phToken As IntPtr) As Integer
    Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal ExistingTokenHandle As IntPtr, _
        ByVal ImpersonationLevel As Integer, _
        ByRef DuplicateTokenHandle As IntPtr) As Integer

    Const LOGON32_LOGON_INTERACTIVE As Integer = 2
    Const LOGON32_PROVIDER_DEFAULT As Integer = 0

    Dim impersonationContext As WindowsImpersonationContext

    Public Function impersonateValidUser(ByVal userName As String, _
        ByVal domain As String, ByVal password As String) As Boolean
        Dim tokenHandle As New IntPtr(0)
        Dim dupeTokenHandle As New IntPtr(0)
        Dim returnValue As Boolean

        Const SecurityImpersonation As Integer = 2

        ' These Win32 calls return nonzero on success, so a zero from either one makes the method
        ' return False without impersonating.
        If LogonUser(userName, domain, password, LOGON32_LOGON_INTERACTIVE, _
                LOGON32_PROVIDER_DEFAULT, tokenHandle) <> 0 Then
            ' SecurityImpersonation asks for an impersonation-level copy of the logon token, which
            ' WindowsIdentity then wraps.
            If DuplicateToken(tokenHandle, SecurityImpersonation, _
                    dupeTokenHandle) <> 0 Then
                Dim newId As New WindowsIdentity(dupeTokenHandle)
                impersonationContext = newId.Impersonate()
                If Not (impersonationContext Is Nothing) Then
                    returnValue = True
                Else
                    returnValue = False
                End If
            Else
                returnValue = False
            End If
        Else
            returnValue = False
        End If
        Return returnValue
    End Function

    Public Sub undoImpersonation()
        impersonationContext.Undo()
    End Sub
End Class
