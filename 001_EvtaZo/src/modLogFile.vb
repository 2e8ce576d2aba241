Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Globalization
Imports Autodesk.Revit.DB

''' <summary>
''' The text log of one export or import. Lines written while no log is open are dropped, and
''' closing an unopened log does nothing.
''' </summary>
Module modLogFile

    ''' <summary>
    ''' Set by the commands before OpenLogFile: the project or model path with extension EXRlog,
    ''' or ZenleLixXRevit.EXRlog in the temp folder.
    ''' </summary>
    Friend LogFileName As String = ""

    Private mLogWriter As StreamWriter

    ''' <summary>
    ''' Passed to AddWarning in place of an element id.
    ''' </summary>
    Friend Enum WarningCodes
        ZenleLixUnexpected = -1
    End Enum

    ''' <summary>
    ''' Starts LogFileName afresh with a header naming the file, the action and the time.
    ''' AutodeskModel is Nothing on export.
    ''' </summary>
    Friend Sub OpenLogFile(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal fileName As String, ByVal action As String)
        CloseLogFile()
        mLogWriter = New StreamWriter(LogFileName, False)
        mLogWriter.AutoFlush = True
        WriteLogFileLine("ZenleLixXRevit log")
        WriteLogFileLine(If(fileName = "", "Unsaved project", fileName) & " " & action)
        WriteLogFileLine("Started " & Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        WriteLogFileLine(" ")
    End Sub

    Friend Sub WriteLogFileLine(ByVal line As String)
        If mLogWriter IsNot Nothing Then mLogWriter.WriteLine(line)
    End Sub

    ''' <summary>
    ''' elementId is 0 when no element is concerned, or a WarningCodes value.
    ''' </summary>
    Friend Sub AddWarning(ByVal message As String, ByVal elementId As Integer, ByVal operation As String)
        Dim line As String
        If elementId = WarningCodes.ZenleLixUnexpected Then
            line = "Unexpected error, " & Trim(operation)
        ElseIf elementId = 0 Then
            line = "Warning, " & Trim(operation)
        Else
            line = "Warning, element " & elementId & ", " & Trim(operation)
        End If
        If Trim(message) <> "" Then line &= ": " & Trim(message)
        WriteLogFileLine(line)
    End Sub

    Friend Sub AddOmittedMemberWarning(ByVal name As String, ByVal reason As String)
        WriteLogFileLine("Warning, member '" & Trim(name) & "' omitted" & reason)
    End Sub

    Friend Sub LogChange(ByVal what As String, ByVal id As ElementId, ByVal detail As String)
        WriteLogFileLine(what & ", element " & id.IntegerValue & If(detail = "", "", " " & detail))
    End Sub

    Friend Sub LogMove(ByVal what As String, ByVal id As ElementId, ByVal displacement As XYZ)
        WriteLogFileLine(String.Format(CultureInfo.InvariantCulture, "Moved {0}, element {1} by ({2:0.####}, {3:0.####}, {4:0.####})",
                                       what, id.IntegerValue, displacement.X, displacement.Y, displacement.Z))
    End Sub

    Friend Sub LogDeletedElements(ByVal what As String, ByVal ids As List(Of ElementId))
        For Each id As ElementId In ids
            WriteLogFileLine("Deleted " & what & ", element " & id.IntegerValue)
        Next
    End Sub

    Friend Sub CloseLogFile()
        If mLogWriter Is Nothing Then Return
        mLogWriter.Close()
        mLogWriter = Nothing
    End Sub

End Module
