Imports System.Reflection
Imports System.Text
Imports System.IO
Imports Autodesk.Revit.DB

Module modUmerUtil
    ''' <summary>
    ''' Makes sure the helper library is loaded, then calls ENC on the worker type late-bound. Input
    ''' passes through ASCII, so non-ASCII characters do not survive. Returns "" when the worker is
    ''' missing or anything throws.
    ''' </summary>
    Public Function Poke58437(InValue As String) As String
        LoadEmbeddedAssembly(True)
        Dim loadedAssemblies() As System.Reflection.Assembly = _
                System.AppDomain.CurrentDomain.GetAssemblies()

        For Each thisAssembly As System.Reflection.Assembly In loadedAssemblies
            If thisAssembly.FullName = My.Resources.String2 Then
                Try
                    Dim oThisAssemblyTypes As System.Type() = thisAssembly.GetTypes
                    For Each thisType In oThisAssemblyTypes

                        If thisType.IsClass AndAlso thisType.FullName.EndsWith(".AllInOneWorker") Then
                            ' the worker is created through reflection and called late-bound
                            Dim classObject = Activator.CreateInstance(thisType)
                            Dim mbAry = GetBytes(InValue)
                            Dim bmAry = classObject.ENC(mbAry)
                            Dim Str1 = GetString(bmAry)
                            Return RemoveBreakText(Str1)
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Line breaks become literal markers so the result stays on one line. Example: "a" CR LF "b"
    ''' becomes "aVBCRVBLFb".
    ''' </summary>
    Private Function RemoveBreakText(ByVal InText As String) As String
        Return InText.Replace(vbLf, "VBLF").Replace(vbCr, "VBCR")

    End Function

    Public Function GetBytes(ByVal str As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    Public Function GetString(ByVal bytes As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(bytes)
    End Function

    ''' <summary>
    ''' Loads the embedded library only when no assembly with that full name is loaded, so repeated
    ''' calls never add a second copy. Returns True when it was already loaded.
    ''' </summary>
    Private Function LoadEmbeddedAssembly(ByVal x2 As Boolean) As Boolean
        Dim v() As Byte = Nothing
        Dim s As String = My.Resources.String1
        Dim bd As String = My.Resources.String2

        Dim loadedAssemblies() As System.Reflection.Assembly = _
            System.AppDomain.CurrentDomain.GetAssemblies()

        For Each ass As System.Reflection.Assembly In loadedAssemblies
            If ass.FullName = bd Then
                Return True
            End If
        Next

        Using vModule As Stream = System.Reflection.Assembly _
                .GetExecutingAssembly().GetManifestResourceStream(s)
            Using ms As New MemoryStream()
                vModule.CopyTo(ms)
                v = ms.ToArray()
            End Using
        End Using

        Assembly.Load(v)
        Return False
    End Function

End Module
