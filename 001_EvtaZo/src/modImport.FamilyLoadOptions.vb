' Supplies Revit's family-load callbacks so that loading a family that already exists in the
' document always goes ahead.
Imports Autodesk.Revit.DB
Partial Module modImport
    Friend Class continueloadingfamilyclass
        Implements IFamilyLoadOptions

        Friend Function OnFamilyFound(ByVal familyInUse As Boolean, ByRef overwriteParameterValues As Boolean) As Boolean Implements Autodesk.Revit.DB.IFamilyLoadOptions.OnFamilyFound
            ' Returning True continues the load; overwriteParameterValues is left as Revit passed
            ' it.
            Return True
        End Function

        Friend Function OnSharedFamilyFound(ByVal sharedFamily As Family, ByVal familyInUse As Boolean, ByRef source As FamilySource, ByRef overwriteParameterValues As Boolean) As Boolean Implements IFamilyLoadOptions.OnSharedFamilyFound
            ' Shared nested families also always load; source and overwriteParameterValues keep
            ' the values Revit passed in.
            Return True
        End Function
    End Class

End Module
