' Writes a Revit add-in manifest that registers four commands, all loaded from one DLL in a folder
' chosen at run time. Main builds that folder from the command-line arguments, or uses the
' executable's own directory when there are none. It then calls WriteXMLFile, which uses
' DirectoryExists to make sure the add-ins folder under the common application data folder exists
' before it overwrites the manifest there. The result goes to the console, and on failure the
' message comes back through the shared errormsg field.
Imports System
Imports System.Text
Imports System.IO

Module modMain
    ''' <summary>
    ''' Set only by WriteXMLFile through its ByRef parameter, and read by Main only after a False
    ''' return.
    ''' </summary>
    Dim errormsg As String
    Sub Main(ByVal args() As String)
        Dim ProgFiles As String = ""


        'Initialize
        If UBound(args) >= 0 Then
            Dim i As Integer
            Dim n As Integer = UBound(args)
            ProgFiles = ""
            ' Rejoins arguments with single spaces, so an unquoted path split by the shell is
            ' rebuilt: {"C:\Program", "Files\Tool\"} becomes "C:\Program Files\Tool\", and after
            ' the trim and backslash step, "C:\Program Files\Tool".
            For i = 0 To n
                ProgFiles = ProgFiles + " " + args(i)
            Next
            ProgFiles = Trim(ProgFiles)
            'Fix the last backslash in the initialpath
            If Len(ProgFiles) > 1 Then
                ' Drop one trailing backslash because "\EvtaZo.dll" is appended later.
                ' A lone "\" is kept by the length check.
                If Right(ProgFiles, 1) = "\" Then
                    ProgFiles = Mid(ProgFiles, 1, Len(ProgFiles) - 1)
                End If
            End If
        Else
            ' DirectoryPath has no trailing backslash, so both branches produce a folder that
            ' needs "\EvtaZo.dll" appended.
            ProgFiles = My.Application.Info.DirectoryPath
        End If

        'Write XML file
        System.Console.Title = "EvtaZo --- Adding XML plugin file"
        System.Console.WriteLine("***** START *****")
        System.Console.WriteLine(" >> Writing XML file...")
        If WriteXMLFile(ProgFiles, errormsg) = True Then
            System.Console.WriteLine(" >> Done!   ")
            System.Console.ResetColor()
            System.Console.WriteLine("***** END   *****")
        Else
            System.Console.ForegroundColor = ConsoleColor.Red
            System.Console.WriteLine(" >> Failed!   ")
            System.Console.WriteLine(" >>" & errormsg)
            System.Console.Beep()
            System.Console.ResetColor()
            System.Console.WriteLine("***** END   *****")
            ' Waits for a key only on failure, so the error stays visible; success exits at once.
            System.Console.ReadKey()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after every manifest line is written and the writer is closed; any
    ''' exception becomes False, with its message in errormsg.
    ''' </summary>
    Private Function WriteXMLFile(initialPath As String, ByRef errormsg As String) As Boolean
        Try
            Dim RevitAddinFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Escapes XML-special characters so the folder can sit inside element text, e.g.
            ' "C:\R&D" becomes "C:\R&amp;D".
            Dim assemblyPath As String = System.Security.SecurityElement.Escape(initialPath)
            If DirectoryExists(RevitAddinFile) Then
                RevitAddinFile = RevitAddinFile + "\Autodesk\Revit\Addins\2020\ZenleLixXRevit.addin"
                ' Append is False, so any existing manifest is replaced on each run; UTF8Encoding
                ' constructed with no arguments writes no byte-order mark.
                Dim writer As New StreamWriter(Trim(RevitAddinFile), False, New UTF8Encoding())
                System.Console.WriteLine(" >>   " + RevitAddinFile)


                ' Write the header
                ' Create the string
                writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
                writer.WriteLine("<RevitAddIns>")
                ' write the Export To ETABS tool
                writer.WriteLine("  <AddIn Type=""Command"">")
                ' With the trailing backslash already removed in Main, this yields exactly one
                ' separator before the DLL name.
                writer.WriteLine("  <Assembly>" + assemblyPath + "\EvtaZo.dll</Assembly>")
                writer.WriteLine("  <AddInId>CB874490-D764-4B85-8A5F-D5C5B9D1107A</AddInId>")
                writer.WriteLine("  <FullClassName>EvtaZo.RevitExportCommand</FullClassName>")
                writer.WriteLine("  <Text>Export to Create New ETABS SAFE or SAP2000 Model...</Text>")
                writer.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                writer.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                writer.WriteLine("  <LanguageType>Unknown</LanguageType>")
                writer.WriteLine("  <VendorId>CSIX</VendorId>")
                writer.WriteLine("  <VendorDescription>Sample Engineering Ltd, www.vendor.example</VendorDescription>")
                writer.WriteLine("</AddIn>")
                ' write the Export To ETABS tool
                writer.WriteLine("<AddIn Type=""Command"">")
                writer.WriteLine("  <Assembly>" + assemblyPath + "\EvtaZo.dll</Assembly>")
                writer.WriteLine("  <AddInId>C3BC807D-0BEA-4971-B69B-B49796120995</AddInId>")
                writer.WriteLine("  <FullClassName>EvtaZo.ExportModelCommand</FullClassName>")
                writer.WriteLine("  <Text>Export to Update Existing ETABS SAFE or SAP2000 Model...</Text>")
                writer.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                writer.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                writer.WriteLine("  <LanguageType>Unknown</LanguageType>")
                writer.WriteLine("  <VendorId>CSIX</VendorId>")
                writer.WriteLine("  <VendorDescription>Sample Engineering Ltd, www.vendor.example</VendorDescription>")
                writer.WriteLine("</AddIn>")
                ' write the Import from ETABS tool
                writer.WriteLine("  <AddIn Type=""Command"">")
                writer.WriteLine("  <Assembly>" + assemblyPath + "\EvtaZo.dll</Assembly>")
                writer.WriteLine("  <AddInId>89F7AB6D-05AB-4b3e-97BD-6BB96030E96D</AddInId>")
                writer.WriteLine("  <FullClassName>EvtaZo.clsZENLELIXNewModel</FullClassName>")
                writer.WriteLine("  <Text>Import to Create New Revit Project from ETABS SAFE or SAP2000...</Text>")
                writer.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                writer.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                writer.WriteLine("  <LanguageType>Unknown</LanguageType>")
                writer.WriteLine("  <VendorId>CSIX</VendorId>")
                writer.WriteLine("  <VendorDescription>Sample Engineering Ltd, www.vendor.example</VendorDescription>")
                writer.WriteLine("</AddIn>")
                ' write the Import from ETABS tool
                writer.WriteLine("<AddIn Type=""Command"">")
                writer.WriteLine("  <Assembly>" + assemblyPath + "\EvtaZo.dll</Assembly>")
                writer.WriteLine("  <AddInId>ECC8D01F-5175-4b9e-85BB-F7290E639050</AddInId>")
                writer.WriteLine("  <FullClassName>EvtaZo.ImportModelCommand</FullClassName>")
                writer.WriteLine("  <Text>Import to Update Existing Revit Project from ETABS SAFE or SAP2000...</Text>")
                writer.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                writer.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                writer.WriteLine("  <LanguageType>Unknown</LanguageType>")
                writer.WriteLine("  <VendorId>CSIX</VendorId>")
                writer.WriteLine("  <VendorDescription>Sample Engineering Ltd, www.vendor.example</VendorDescription>")
                writer.WriteLine("</AddIn>")
                ' The root element must close after the last AddIn block and before Close flushes
                ' the file.
                writer.WriteLine("</RevitAddIns>")
                writer.Close()
                Return True
            Else
                ' Rebuilds the path for the message, because in this branch RevitAddinFile still
                ' holds only the base folder.
                errormsg = "Unable to find and create directory '" & System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Autodesk\Revit\Addins\2020'."
                Return False
            End If
        Catch ex As Exception
            errormsg = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the add-ins folder already exists or is created; CreateDirectory also
    ''' makes any missing parent folders, and exceptions it throws reach WriteXMLFile's Catch.
    ''' </summary>
    Private Function DirectoryExists(baseFolder As String) As Boolean
        If Directory.Exists(baseFolder & "\Autodesk\Revit\Addins\2020") Then
            Return True
        Else
            If (Directory.CreateDirectory(baseFolder & "\Autodesk\Revit\Addins\2020")).Exists Then
                Return True
            End If
        End If
        ' Reached only when CreateDirectory returns a DirectoryInfo whose Exists is False.
        Return False
    End Function
End Module
