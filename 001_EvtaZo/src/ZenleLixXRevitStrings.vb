Option Strict Off
Option Explicit On

Module ZenleLixXRevitStrings

    ''' <summary>
    ''' Feet as feet-and-inches text to the nearest 1/16 inch, the feet left out below one foot:
    ''' 0.0625 gives 3/4", 1.3125 gives 1'-3 3/4".
    ''' </summary>
    Friend Function ConvertToArchitectUnits(ByVal feet As Double) As String
        Dim sixteenths As Long = CLng(Math.Round(feet * 192, MidpointRounding.AwayFromZero))
        Dim wholeFeet As Long = sixteenths \ 192
        Dim inches As Long = (sixteenths Mod 192) \ 16
        Dim numerator As Long = sixteenths Mod 16
        Dim denominator As Long = 16
        While numerator > 0 AndAlso numerator Mod 2 = 0
            numerator \= 2
            denominator \= 2
        End While
        Dim s As String = inches.ToString()
        If numerator > 0 Then s = If(inches > 0, s & " ", "") & numerator & "/" & denominator
        s &= """"
        If wholeFeet > 0 Then s = wholeFeet & "'-" & s
        Return s
    End Function

End Module
