Option Strict Off
Option Explicit On

''' <summary>
''' Licence manager (LM). MainLM loads the maker's licence library and reads the licence;
''' LicenseError refuses to run without a valid key; ReleaseLicense gives back what MainLM took.
''' </summary>
Module modLicense

    ''' <summary>
    ''' Licence state read from the licence library. ErrorNum: 10 library not found, 30 days out of
    ''' range, 40 licence type not allowed, 50 no key found.
    ''' </summary>
    Friend Structure udtLMLicense
        Dim LMError As Boolean
        Dim ErrorNum As Integer
        Dim NumberDaysLeft As Integer
        Dim TypeOfLicense As Integer
        Dim Locked As Boolean
        Dim ShowMessage As Boolean
    End Structure

    Private Const LMDllName As String = "ZenleLixLM.dll"

    Friend LMHandle As Integer
    Friend KeyFound As Boolean
    Friend TypeOfLicense As String = ""
    Friend LMLicense As udtLMLicense

    ''' <summary>
    ''' Loads the licence library and reads the licence. Without the library LMHandle is 0, LMError
    ''' is set and no key is found.
    ''' </summary>
    Friend Sub MainLM()
        ReleaseLicense()
        KeyFound = False
        TypeOfLicense = ""
        LMLicense.LMError = True
        LMLicense.ErrorNum = 10
        LMLicense.NumberDaysLeft = 0
        LMLicense.TypeOfLicense = 0
        LMLicense.Locked = False

        ' The kernel32 Declares throw where there is no kernel32 (Mono): that counts as not found.
        Try
            If Not LoadDLL(LMDllName, LMHandle, True) Then LMHandle = 0
        Catch ex As Exception
            LMHandle = 0
        End Try
        If LMHandle = 0 Then Exit Sub

        ' The key check itself belongs to the maker's library and is not part of this code, so a
        ' loaded library still yields no key.
        LMLicense.LMError = False
        LMLicense.ErrorNum = 50
    End Sub

    ''' <summary>
    ''' True, after telling the user why, when no valid licence key was found.
    ''' </summary>
    Friend Function LicenseError() As Boolean
        If KeyFound Then Return False

        Dim reason As String
        If LMHandle = 0 Then
            reason = "The licence manager " & ExecutableFilePath & LMDllName & " was not found."
        Else
            Select Case LMLicense.ErrorNum
                Case 30
                    reason = "The licence has expired."
                Case 40
                    reason = "This type of licence is not allowed."
                Case Else
                    reason = "No licence key was found."
            End Select
        End If
        MsgBox(reason & vbCrLf & "ZenleLixXRevit cannot run without a valid licence.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, ZENLELIX_Name)
        Return True
    End Function

    ''' <summary>
    ''' Frees the licence library MainLM loaded. Does nothing when none is loaded.
    ''' </summary>
    Friend Sub ReleaseLicense()
        If LMHandle <> 0 Then FreeLibrary(LMHandle)
        LMHandle = 0
        KeyFound = False
    End Sub

End Module
