' Provides the Revit database helpers used by import and synchronisation: version checks, a
' two-way map between localized and English family or parameter names, scans of the Revit content
' library for column and framing family files, creation and binding of shared text parameters,
' extensible-storage schemas that tie originating-program GUIDs to an element's unique id, and
' typed get/set wrappers around element parameters. The name map is filled from resources and an
' optional text file beside the add-in, and ImperialFamilyOrParameterName then normalizes names
' for the library scans and for parameter lookups. ImportSetLibraryPath and
' GetCurrentRevitReleaseAndBuild must run before the library scans, and SharedParametersFileName
' must be set before CreateSharedparameterFile. Most helpers read the active document through
' pApplication, and the ones that change the model must run inside an open transaction.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Module RevitDBUtils

    ''' <summary>
    ''' Set by CreateSharedparameterFile, which passes it ByRef into CreateSharedFileForZENLELIX; it
    ''' ends True only when the shared parameter file was created or opened and registered with the
    ''' session.
    ''' </summary>
    Friend SharedFileDefined As Boolean = False
    ''' <summary>
    ''' Fixed GUIDs of the shared text parameters bound to grids and framing. A shared parameter is
    ''' identified by its GUID, so changing any of these strings makes Revit treat it as a different
    ''' parameter from the one already stored in existing projects.
    ''' </summary>
    Private GridLineParameterGuid As String = "f8a71a69-bf15-4534-98d8-8e9225750941"
    Private framingEtabsGuidParameterGuid As String = "ccf2cdbe-2932-4c09-af60-dc835b455e6d"
    Private framingSAP2000GuidParameterGuid As String = "de865d83-86be-4a4f-9c42-ae60f46178b4"
    Private framingSAFEGuidParameterGuid As String = "8fa0ba48-66ec-4ec3-ab34-dfa278503438"
    Private startMaxReactionParameterGuid As String = "6c8fb4b0-075c-4662-85d0-7c5cae01232b"
    Private endMaxReactionParameterGuid As String = "11908a99-8d2e-43a6-9dba-52cc782c954a"
    Private framingETABSLabelParameterGuid As String = "c164a46e-44e5-402e-b5cf-c251bfda81b6"
    Private framingETABSNameParameterGuid As String = "5c5c0995-cbfb-4963-82f8-740d527c1c72"
    Private framingSap2000NameParameterGuid As String = "44790c92-c00a-4b39-809d-9d0aafa6baa0"
    Private framingSAFENameParameterGuid As String = "5510c184-bd34-464f-8a81-6618fac84989"

    ''' <summary>
    ''' Columns, floors and walls each get their own GUID set, so parameters with the same display
    ''' name in different parameter groups stay distinct shared parameters.
    ''' </summary>
    Private columnEtabsGuidParameterGuid As String = "6bf0f8d5-27e8-4673-ab12-a798f0a5b24f"
    Private columnSAP2000GuidParameterGuid As String = "406ecf52-7d71-4505-92dd-dc564eaa73f4"
    Private columnSAFEGuidParameterGuid As String = "9e3280ee-8b26-4c1b-8b5e-606e23a05e1b"
    Private columnETABSLabelParameterGuid As String = "dccb8dd0-a887-4037-8cf1-f2d649ee2204"
    Private columnETABSNameParameterGuid As String = "b024ec30-42a6-4867-ac3e-1db7dc8241e1"
    Private columnSap2000NameParameterGuid As String = "a3d7582a-3F03-461c-9c2e-f982677babf7"
    Private columnSAFENameParameterGuid As String = "6e68464e-ed42-4165-a61f-fe6a64aba52c"


    Private floorEtabsGuidParameterGuid As String = "16b0c55a-9d14-430d-94c8-a9c20f7887a7"
    Private floorSAP2000GuidParameterGuid As String = "2f605bb4-be41-420b-af7d-9367f2c382eb"
    Private floorSAFEGuidParameterGuid As String = "a89c4742-4ada-4ad4-a31c-181d577126de"
    Private floorETABSLabelParameterGuid As String = "27e3ac7f-8ab3-45f4-89df-1fd8a55b6ad4"
    Private floorETABSNameParameterGuid As String = "b4f9a869-9405-4a0c-9252-960b4b1f043b"
    Private floorSap2000NameParameterGuid As String = "d104fc16-5cbb-4552-b78a-7c42dbfab33e"
    Private floorSAFENameParameterGuid As String = "73bdfdb0-eeb5-4905-9e5f-df87c742dec2"
    Private floorComputedSlopeParameterGuid As String = "e11a938c-fef6-4f8b-9796-862b3f976cd7"

    Private wallEtabsGuidParameterGuid As String = "cbff3249-0b3c-4efd-ab2c-e9f7599a04c8"
    Private wallSAP2000GuidParameterGuid As String = "5840d32c-37d6-42aa-b391-aa28ee269c48"
    Private wallSAFEGuidParameterGuid As String = "eed77daa-2ca4-42f1-b843-504b4575ed8f"
    Private wallETABSLabelParameterGuid As String = "8e4d7796-9bb9-406c-a49b-42e31a0a0d63"
    Private wallETABSNameParameterGuid As String = "914d5729-749e-4626-b05f-8560fffbadef"
    Private wallSap2000NameParameterGuid As String = "c0554a91-afaa-4c46-ab61-2a7bd825ba73"
    Private wallSAFENameParameterGuid As String = "fb2fbd7d-0d5a-4cbd-af4e-71074c3e9091"

    ''' <summary>
    ''' Extensible-storage schema GUIDs; Schema.Lookup finds a schema only by this GUID, so each
    ''' string must match the one used when entities were first saved in a model.
    ''' </summary>
    Private ZenleLixXRevit2013GuidSchemaGuidString As String = "d4be718e-e5b6-42e4-b5a4-4f78d98d49d6"
    Private ZenleLixXRevit2018GuidSchemaGuidString As String = "5bdb296c-6bd2-4555-8cea-b8e486699b69"
    Private EvtaZoGuidSchemaGuidString As String = "e665d964-5da4-42d3-8726-fce4f51d5d44"

    ''' <summary>
    ''' Maps localized or file-defined family and parameter names to the English names the rest of
    ''' the code compares against; keys compare case-insensitively, so "Depth" and "DEPTH" hit the
    ''' same entry.
    ''' </summary>
    Private InternationalToEnglishFamilyAndParameterDictionary As SortedDictionary(Of String, String) =
                      New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Reverse map used to turn English library folder names into localized ones; only lines from
    ''' the mapping file fill it, because the built-in resource entries go into the forward map
    ''' alone.
    ''' </summary>
    Private EnglishToInternationalFamilyAndParameterDictionary As SortedDictionary(Of String, String) =
                      New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Full path of the shared parameter file; CreateSharedparameterFile creates an empty file here
    ''' if none exists, then points the Revit session at it.
    ''' </summary>
    Friend SharedParametersFileName As String
    ''' <summary>
    ''' Stays Nothing until ImportSetLibraryPath runs; both library scans exit early while it is
    ''' Nothing, leaving their dictionaries empty.
    ''' </summary>
    Private RevitLibraryPaths As List(Of String)

    '
    Friend Function CheckMatchingRevitVersion(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData) As Boolean

        ' Refreshes the release, build and language globals first, so the check below reads the
        ' running session rather than values left from an earlier call.
        GetCurrentRevitReleaseAndBuild(commandData)

        ' Contains is a substring test on the release string, so any release text that includes
        ' the required year passes.
        If Not CurrentRevitRelease.Contains("2020") Then

            MsgBox("ZenleLixXRevit Version 2020.0 requires Revit 2020", MsgBoxStyle.Exclamation)
            Return False
        Else
            Return True

        End If

    End Function
    '
    Friend Sub GetCurrentRevitReleaseAndBuild(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData)
        ' These globals are read later: the language decides which library folder names the scans
        ' use, and the release and build are written to the log.
        CurrentRevitRelease = commandData.Application.Application.VersionNumber
        CurrentRevitBuild = commandData.Application.Application.VersionBuild
        CurrentRevitLanguage = commandData.Application.Application.Language
    End Sub
    '

    Friend Function InitializeInternationalToEnglishFamilyAndParameterDictionary() As Boolean

        ' Resource entries go in first, and file lines below never overwrite an existing key, so a
        ' mapping-file line cannot replace a built-in translation.
        InitializeChineseToEnglishFamilyAndParameterDictionary()

        ExecutableFilePath = My.Application.Info.DirectoryPath

        Dim nameOfFrameMapFile As String = "ZenleLixXRevit Family Name Mapping.txt"
        Dim fullPathOfFrameMapFile As String = IO.Path.Combine(ExecutableFilePath, nameOfFrameMapFile)
        ' A missing mapping file is not an error; only the built-in resource entries are then
        ' available and the reverse map stays empty.
        If Not IO.File.Exists(fullPathOfFrameMapFile) Then

            Return True

        End If

        ' Declared outside the Try so the Finally block can close the reader whichever Return is
        ' taken.
        Dim tr1 As IO.StreamReader = Nothing
        Try
            tr1 = New IO.StreamReader(fullPathOfFrameMapFile)
            Dim lineText As String = ""
            Dim foundName As Boolean = False

            ' Lines before the header marker are skipped; lineText keeps the marker line when
            ' found, and that same line must also carry the internal version text.
            While tr1.Peek <> -1 And Not foundName
                lineText = tr1.ReadLine
                foundName = lineText.Contains("ZenleLixXRevit Family Name Mapping File")
            End While
            If Not foundName Then

                ' Each problem is reported through an OK/Cancel prompt, and the function returns
                ' True only when the user picks OK, so the caller decides whether to go on with a
                ' partial map.
                Return MsgBox(fullPathOfFrameMapFile + vbCrLf + " is not a valid family name mapping file. Proceed anyway?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
            End If

            Dim versionOk As Boolean
            Dim internalVersion As Double
            Dim internalVersionTextInFile As String = "Internal version"
            ' Worked case: a header line ending in "Internal version 1.0" leaves " 1.0" after the
            ' marker, Double.Parse gives 1.0 and versionOk becomes True; a header line without the
            ' marker leaves versionOk False and leads to the prompt in the Else branch.
            If lineText.Contains(internalVersionTextInFile) Then
                Dim i As Integer = lineText.IndexOf(internalVersionTextInFile)
                Dim afterTextString As String = lineText.Substring(i + internalVersionTextInFile.Length)
                Try
                    internalVersion = Double.Parse(afterTextString)
                Catch ex As Exception

                    Return MsgBox(fullPathOfFrameMapFile + vbCrLf + " is not a recognized internal version. Proceed anyway?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
                End Try
                ' Only the exact value 1.0 is accepted; a file stamped 1.1 or 2.0 reaches the same
                ' prompt as an unreadable version.
                versionOk = (internalVersion = 1.0)
            End If

            If versionOk Then

                ' Remaining lines are read as assignments; blank lines are skipped, and lines
                ' without "=" are ignored by SplitFrameMappingLine with no prompt, so they can
                ' serve as free text.
                Do While tr1.Peek <> -1

                    lineText = tr1.ReadLine

                    If Not String.IsNullOrEmpty(lineText) Then

                        Dim lineIgnored As Boolean = False
                        Dim revitName As String = ""
                        Dim exrName As String = ""

                        If SplitFrameMappingLine(lineText, revitName, exrName, lineIgnored) Then

                            ' The first occurrence wins in each direction: a later line with the
                            ' same localized name, or with the same English name, is dropped
                            ' rather than replacing the earlier entry.
                            If Not InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(revitName) Then
                                InternationalToEnglishFamilyAndParameterDictionary(revitName) = exrName
                            End If

                            If Not EnglishToInternationalFamilyAndParameterDictionary.ContainsKey(exrName) Then
                                EnglishToInternationalFamilyAndParameterDictionary(exrName) = revitName
                            End If
                        Else
                            If lineIgnored Then

                                ' Shown once per malformed line that contains "="; the reply is
                                ' not used and reading continues with the next line.
                                MsgBox(lineText + vbCrLf + " is not a correct assignment", MsgBoxStyle.OkCancel)

                            End If
                        End If
                    End If
                Loop
            Else

                Return MsgBox(fullPathOfFrameMapFile + vbCrLf + " is not a recognized internal version. Proceed anyway?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok

            End If
        Catch ex As Exception

            ' Any exception while opening or reading ends the read here; entries added before the
            ' failure stay in both dictionaries.
            Return MsgBox("Unable to open " + fullPathOfFrameMapFile + vbCrLf + "Proceed anyway?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok

        Finally
            ' Runs on every exit path, including the early Returns inside the Try.
            If tr1 IsNot Nothing Then tr1.Close()
        End Try

        Return True

    End Function
    '
    Private Function SplitFrameMappingLine(ByVal lineText As String, ByRef revitName As String, ByRef exrName As String, ByRef lineIgnored As Boolean) As Boolean

        ' Expects a line of the form 'localized name' = 'English name'. A line without "=" returns
        ' False with lineIgnored untouched, so the caller treats it as free text; a line with "="
        ' but no quote is flagged as a bad assignment.
        If String.IsNullOrEmpty(lineText) OrElse Not lineText.Contains("=") Then
            Return False
        End If
        If Not lineText.Contains("'") Then
            lineIgnored = True
            Return False

        End If
        ' Counts every character so the line can be required to hold exactly one "=" and exactly
        ' four quotes; both keys are present here because the checks above already found each
        ' character.
        Dim count As New SortedDictionary(Of Char, Integer)

        For i = 0 To lineText.Length - 1
            If count.ContainsKey(lineText(i)) Then
                count(lineText(i)) += 1
            Else
                count(lineText(i)) = 1
            End If
        Next
        ' Example: 'A' = 'B' = 'C' has two equals signs and 'A = 'B' has three quotes, so both are
        ' flagged and rejected.
        If count("="c) <> 1 Or count("'"c) <> 4 Then
            lineIgnored = True
            Return False
        Else
            Dim quoteChar As Char() = {"'"c}
            ' Worked case for 'Mur' = 'Wall': the first quote is at 0, s becomes "Mur' = 'Wall'",
            ' the next quote at 3 gives revitName "Mur", s becomes " = 'Wall'", the "=" at 1
            ' leaves " 'Wall'", and trimming spaces then quotes gives exrName "Wall".
            Dim c As Integer = lineText.IndexOf("'"c)
            Dim s As String = lineText.Substring(c + 1)
            c = s.IndexOf("'"c)
            revitName = Trim(s.Substring(0, c))
            s = s.Substring(c + 1)           '@s starts at the second "'"
            c = s.IndexOf("=")              '@The first equal ("=")
            If c = -1 Then                  '@Not found
                lineIgnored = True
                Return False
            End If
            s = s.Substring(c + 1)           '@s gets chars after the "="
            s = Trim(s)
            exrName = Trim(s.Trim(quoteChar))
            ' A right side holding only quotes, such as '', leaves exrName empty and returns False
            ' with lineIgnored still False, so no prompt is shown for it.
            Return Not String.IsNullOrEmpty(s) AndAlso Not String.IsNullOrEmpty(exrName)
        End If

    End Function

    Private Sub InitializeChineseToEnglishFamilyAndParameterDictionary()

        ' Keys are localized resource strings and values the same-named English constants; indexer
        ' assignment overwrites, so calling this again only resets these entries.
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_RECTANGULAR_COLUMN) = strCONCRETE_RECTANGULAR_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_ROUND_COLUMN) = strCONCRETE_ROUND_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_SQUARE_COLUMN) = strCONCRETE_SQUARE_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_RECTANGULAR_COLUMN) = strPRECAST_RECTANGULAR_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_DOUBLE_TEE) = strPRECAST_DOUBLE_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_INVERTED_TEE) = strPRECAST_INVERTED_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_L_SHAPED_BEAM) = strPRECAST_L_SHAPED_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_RECTANGULAR_BEAM) = strPRECAST_RECTANGULAR_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_RECTANGULAR_BEAM) = strCONCRETE_RECTANGULAR_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_SINGLE_TEE) = strPRECAST_SINGLE_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPlate) = strPlate
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strRoundBar) = strRoundBar
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strDEPTH) = strDEPTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strWIDTH) = strWIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSeat) = strSeat
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSTEM_WIDTH) = strSTEM_WIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSLAB_DEPTH) = strSLAB_DEPTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strTEE_WIDTH) = strTEE_WIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strLENGTH) = strLENGTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strTHICKNESS) = strTHICKNESS
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strAngle) = strAngle


    End Sub
    '
    Friend Function ImperialFamilyOrParameterName(ByVal InName As String) As String
        '
        InName = Trim(InName)                       '@Out prefix if any and trim spaces
        ' strMatch is the name with an "M_" prefix removed, compared without case; a name that is
        ' just "M_" is too short and stays whole.
        Dim strMatch As String = InName
        '
        If Len(InName) > 2 AndAlso UCase(Left(InName, 2)) = "M_" Then
            strMatch = Mid(InName, 3, Len(InName) - 2)
        End If
        '
        If InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(InName) Then
            Return InternationalToEnglishFamilyAndParameterDictionary(InName)
        End If
        '
        If InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(strMatch) Then
            Return InternationalToEnglishFamilyAndParameterDictionary(strMatch)
        End If
        '
        If String.Compare(strMatch, "CHS-CIRCULAR HOLLOW SECTION-COLUMN", True) = 0 Then
            Return "HSS-ROUND HOLLOW STRUCTURAL"
        End If

        If String.Compare(strMatch, "L-ANGLEL-COLUMN", True) = 0 Then
            Return "L-ANGLE-COLUMN"
        End If
        Return strMatch
        '
    End Function
    '
    Friend Function InternationalFamilyOrParameterName(ByVal InName As String) As String
        '
        If EnglishToInternationalFamilyAndParameterDictionary.ContainsKey(InName) Then
            Return EnglishToInternationalFamilyAndParameterDictionary(InName)
        End If

        Return InName

    End Function
    '
    Friend Function CheckCurrentRevitVersionAndRevitBuild() As Boolean
        ' Writes the fixed build identifiers and the running session's release and build to the
        ' log; it compares nothing and always returns True.
        WriteLogFileLine("CSixRevit Revit API Build Version = 2020.0")
        WriteLogFileLine("CSixRevit Build = " & RevitBuild())
        WriteLogFileLine(" ")
        WriteLogFileLine("Current Revit Version = " & CurrentRevitRelease)
        WriteLogFileLine("Current Revit Build = " & CurrentRevitBuild)
        '
        Return True
        '
    End Function
    '
    Friend Function RevitBuild() As String
        '
        If Environment.Is64BitOperatingSystem Then
            ' Only the suffix depends on operating system bitness; the build stamp itself is
            ' fixed.
            Return "20190327_2315(x64)"
        End If
        Return "20190327_2315"
        '
    End Function
    '
    Friend Function GetElementsOfClass(ByVal targetType As Type, Optional ByVal GetSelectedItems As Boolean = False) As ICollection(Of ElementId)
        '
        Dim uiDoc As Autodesk.Revit.UI.UIDocument = pApplication.ActiveUIDocument


        Dim collector As FilteredElementCollector
        ' With GetSelectedItems the collector is limited to the current selection, otherwise it
        ' covers the whole active document; OfClass then keeps elements of the given Revit class.
        If GetSelectedItems Then
            Dim selIds As ICollection(Of ElementId) = uiDoc.Selection.GetElementIds()
            collector = New FilteredElementCollector(uiDoc.Document, selIds)
        Else
            collector = New FilteredElementCollector(uiDoc.Document)
        End If

        collector.OfClass(targetType)
        Return collector.ToElementIds()

    End Function
    '
    Friend Function GetAllElements(ByVal GetSelectedItems As Boolean) As ICollection(Of ElementId)
        '

        Dim uiDoc As Autodesk.Revit.UI.UIDocument = pApplication.ActiveUIDocument

        ' The selection path returns the selected ids as they are, without the element-type
        ' exclusion applied to the whole-document path below.
        If GetSelectedItems Then
            Return uiDoc.Selection.GetElementIds()
        End If
        '
        Dim collector As New FilteredElementCollector(uiDoc.Document)
        If collector Is Nothing Then
            Return Nothing
        End If
        ' ElementType objects such as family symbols are excluded, so only non-type elements come
        ' back.
        Return collector.WhereElementIsNotElementType.ToElementIds()
        '
    End Function
    '
    Friend Function GetElementsOfClassAndCat(ByVal targetType As Type, ByVal targetCategory As BuiltInCategory) As ICollection(Of ElementId)
        '
        Dim classFilter As New ElementClassFilter(targetType)
        ' The class and category filters are combined with a logical AND, so an element must match
        ' both; the search always covers the whole active document, never the selection.
        Dim catFilter As New ElementCategoryFilter(targetCategory)
        Dim catAndClassFilter As New LogicalAndFilter(classFilter, catFilter)
        Dim collector As New FilteredElementCollector(pApplication.ActiveUIDocument.Document)
        If collector Is Nothing Then
            Return Nothing
        End If

        Return collector.WherePasses(catAndClassFilter).ToElementIds()

    End Function
    Friend Function GetFamiliesOfCat(ByVal targetCategory As BuiltInCategory) As List(Of Family)
        '
        Dim retFamilies As List(Of Family) = New List(Of Family)
        ' Collects every family in the document, then keeps those whose category id, compared as
        ' an integer, equals the BuiltInCategory value; a built-in category's element id carries
        ' its enum value, which makes this compare valid.
        Dim families As ICollection(Of Autodesk.Revit.DB.ElementId) = GetElementsOfClass(GetType(Family), False)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each elId As ElementId In families
            Dim fam As Family = TryCast(doc.GetElement(elId), Family)
            ' Families with no family category are skipped instead of raising on the Id access
            ' below.
            If fam IsNot Nothing AndAlso fam.FamilyCategory IsNot Nothing Then
                If fam.FamilyCategory.Id.IntegerValue = targetCategory Then
                    retFamilies.Add(fam)
                End If
            End If
        Next

        Return retFamilies
    End Function
    '
    Friend Function GetNamedFamilyOfCat(ByVal targetName As String, ByVal targetCategory As BuiltInCategory) As Family

        ' Returns the first family, in collector order, whose category matches and whose name
        ' equals targetName ignoring case; Nothing when none does.
        Dim families As ICollection(Of Autodesk.Revit.DB.ElementId) = GetElementsOfClass(GetType(Family), False)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each elId As ElementId In families
            Dim fam As Family = TryCast(doc.GetElement(elId), Family)
            If fam IsNot Nothing AndAlso fam.FamilyCategory IsNot Nothing Then
                If fam.FamilyCategory.Id.IntegerValue = targetCategory Then
                    If String.Compare(fam.Name, targetName, True) = 0 Then
                        Return fam
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function
    '
    Friend Function GetFamilyTypes(ByVal inFamily As Family) As SortedSet(Of String)
        '
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        ' Returns Nothing rather than an empty set when the family or active document is missing,
        ' so callers must test for Nothing.
        If inFamily Is Nothing Or doc Is Nothing Then
            Return Nothing
        End If
        '
        Dim retTypes As SortedSet(Of String) = New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        '
        Dim famTypes As ISet(Of ElementId) = inFamily.GetFamilySymbolIds()
        ' The set ignores case, so two types named "300x300" and "300X300" collapse into one
        ' entry.
        For Each elId As ElementId In famTypes
            Dim famType As FamilySymbol = TryCast(doc.GetElement(elId), FamilySymbol)
            If famType IsNot Nothing Then
                retTypes.Add(famType.Name)
            End If
        Next
        '
        Return retTypes

    End Function

    Friend Sub ImportSetLibraryPath(m_revit As Autodesk.Revit.ApplicationServices.Application)
        '
        RevitLibraryPaths = New List(Of String)

        ' GetLibraryPaths maps library names to folders; only the folder values are kept, and the
        ' list is rebuilt on each call so paths from an earlier call do not linger.
        Dim libPaths As Dictionary(Of String, String) = CType(m_revit.GetLibraryPaths(), Dictionary(Of String, String))
        For Each path As String In libPaths.Values
            RevitLibraryPaths.Add(path)
        Next
        '
    End Sub
    '
    Friend Sub GetColumnFamilyNamesInLibrary()

        ' The shared dictionary is cleared first, so each call reflects only the files found now;
        ' it stays empty when library paths were never set.
        ColumnFamilyFilenames.Clear()

        If RevitLibraryPaths Is Nothing Then Exit Sub

        ' Folder names pass through the reverse map so a mapping file can localize them. The
        ' trailing backslash matters: GetDirectoryName below then returns the folder itself, e.g.
        ' "Lib" combined with "Structural Columns\Steel\" gives "Lib\Structural Columns\Steel".
        Dim steelDir As String = InternationalFamilyOrParameterName("Structural Columns\Steel\")
        Dim concreteDir As String = InternationalFamilyOrParameterName("Structural Columns\Concrete\")
        Dim precastDir As String = InternationalFamilyOrParameterName("Structural Columns\Precast Concrete\")
        Dim woodDir As String = InternationalFamilyOrParameterName("Structural Columns\Wood\")

        ' In a Simplified Chinese session three of the folder names come from resources instead,
        ' replacing any mapped value.
        If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
            steelDir = My.Resources.nameStructuralColumnsSteel
            concreteDir = My.Resources.nameStructuralColumnsConcrete
            woodDir = My.Resources.nameStructuralColumnsWood
        End If

        ' Library paths are scanned in order and folders in the order steel, concrete, precast,
        ' wood; because the first file found for a name is kept, earlier paths and folders win on
        ' duplicates. An exception skips the rest of that path's folders but not later paths.
        For Each libPath As String In RevitLibraryPaths
            Try
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, steelDir)), modImportNew.ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, concreteDir)), modImportNew.ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, precastDir)), modImportNew.ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, woodDir)), modImportNew.ColumnFamilyFilenames)

            Catch ex As Exception

            End Try

        Next

    End Sub
    Private Sub AddFamilyFileNamesToDictionary(aLibraryDir As String, familyFilenames As SortedDictionary(Of String, String))
        ' The Static counter is shared by every call, including calls from different library
        ' paths. Each increment below is matched by the decrement in the Finally after the loop.
        Static aLevel As Integer = 0                        '@Used to limit recursion depth
        ' A missing folder is skipped quietly, so a library without one of the material folders is
        ' tolerated.
        If Not IO.Directory.Exists(aLibraryDir) Then Exit Sub
        ' Depth counts from 0 at the folder handed in by the scan, so folders at depths 0 to 9 are
        ' read and anything 10 levels below it is not.
        If aLevel = 10 Then Exit Sub                        '@Extreme level: Just give up
        '
        For Each afilename As String In IO.Directory.GetFiles(aLibraryDir)
            ' Only .rfa files count, with the extension compared without case; the key is the base
            ' name passed through ImperialFamilyOrParameterName, so "M_" prefixes and localized
            ' names map to the English family name.
            If String.Compare(IO.Path.GetExtension(afilename), ".RFA", True) = 0 Then
                Dim baseName As String = ImperialFamilyOrParameterName(IO.Path.GetFileNameWithoutExtension(afilename))
                ' Files in a folder are added before its subfolders are visited, so a family at a
                ' shallower level keeps its key over a same-named file deeper down.
                If Not familyFilenames.ContainsKey(baseName) Then
                    familyFilenames(baseName) = afilename
                End If
            End If
        Next
        '
        aLevel = aLevel + 1
        Try
            For Each adirectory As String In IO.Directory.GetDirectories(aLibraryDir)           '@Search the subdirectories
                AddFamilyFileNamesToDictionary(adirectory, familyFilenames)
            Next
            '
        Finally
            aLevel = aLevel - 1
        End Try
    End Sub
    '
    Friend Sub GetFramingFamilyNamesInLibrary()

        ' Same scan as for columns but into the framing dictionary; in a Simplified Chinese
        ' session all four folder names, precast included, come from resources.
        FramingFamilyFilenames.Clear()

        If RevitLibraryPaths Is Nothing Then Exit Sub

        Dim steelDir As String = InternationalFamilyOrParameterName("Structural Framing\Steel\")
        Dim concreteDir As String = InternationalFamilyOrParameterName("Structural Framing\Concrete\")
        Dim precastDir As String = InternationalFamilyOrParameterName("Structural Framing\Precast Concrete\")
        Dim woodDir As String = InternationalFamilyOrParameterName("Structural Framing\Wood\")

        If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
            steelDir = My.Resources.nameStructuralFramingSteel
            concreteDir = My.Resources.nameStructuralFramingConcrete
            precastDir = My.Resources.nameStructuralFramingPrecaseConcrete
            woodDir = My.Resources.nameStructuralFramingWood
        End If

        For Each libPath As String In RevitLibraryPaths
            Try
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, steelDir)), modImportNew.FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, concreteDir)), modImportNew.FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, precastDir)), modImportNew.FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(IO.Path.GetDirectoryName(IO.Path.Combine(libPath, woodDir)), modImportNew.FramingFamilyFilenames)

            Catch ex As Exception

            End Try

        Next
    End Sub


    Friend Function CreateSharedparameterFile() As Boolean
        '
        Try
            '
            SharedFileDefined = False
            ' The session's shared parameter file is switched to SharedParametersFileName; if that
            ' fails, no group or binding is attempted and the function returns False.
            Dim SharedParametersFile As DefinitionFile = CreateSharedFileForZENLELIX(SharedParametersFileName, SharedFileDefined)
            If Not SharedFileDefined Then Return False
            '
            Dim lstNames As List(Of String) = New List(Of String)({"ETABS GUID"})
            ' Names and GUIDs are parallel lists matched by index, so name i gets GUID i; keep
            ' both lists in the same order when adding a parameter.
            Dim lstGUIDs As List(Of String) = New List(Of String)({GridLineParameterGuid})
            ' The grid result is not part of the return value; only the framing, column, floor and
            ' wall results decide it.
            CreateSpecificCategoryParameters(SharedParametersFile,
                                             BuiltInCategory.OST_Grids,
                                             "ZENLELIX_PARAMETERS_GRID", lstNames, lstGUIDs)

            '
            Dim frameParamNames As List(Of String) = New List(Of String)(
            {"ETABS GUID", "SAP2000 GUID", "SAFE GUID", "Start Max. Shear Reaction", "End Max. Shear Reaction", "ETABS Label", "ETABS Name", "SAP2000 Name", "SAFE Name"})

            Dim frameParamGuids = New List(Of String)({framingEtabsGuidParameterGuid, framingSAP2000GuidParameterGuid, framingSAFEGuidParameterGuid, startMaxReactionParameterGuid, endMaxReactionParameterGuid, framingETABSLabelParameterGuid, framingETABSNameParameterGuid, framingSap2000NameParameterGuid, framingSAFENameParameterGuid})
            ' Framing gets nine parameters and the other three categories seven each; framing adds
            ' the start and end shear reaction entries.
            Dim frameParamOk As Boolean = CreateSpecificCategoryParameters(SharedParametersFile,
                                                                           BuiltInCategory.OST_StructuralFraming,
                                                                           "ZENLELIX_PARAMETERS", frameParamNames, frameParamGuids)
            '
            Dim columnParamNames As New List(Of String)(
            {"ETABS GUID", "SAP2000 GUID", "SAFE GUID", "ETABS Label", "ETABS Name", "SAP2000 Name", "SAFE Name"})

            Dim columnParamGuids As New List(Of String)({columnEtabsGuidParameterGuid, columnSAP2000GuidParameterGuid, columnSAFEGuidParameterGuid, columnETABSLabelParameterGuid, columnETABSNameParameterGuid, columnSap2000NameParameterGuid, columnSAFENameParameterGuid})

            Dim columnParamOk As Boolean = CreateSpecificCategoryParameters(SharedParametersFile,
                                                                            BuiltInCategory.OST_StructuralColumns,
                                                                            "ZENLELIX_PARAMETERS_COLUMNS", columnParamNames, columnParamGuids)
            '
            Dim floorParamNames As List(Of String) = New List(Of String)(
            {"ETABS GUID", "SAP2000 GUID", "SAFE GUID", "ETABS Label", "ETABS Name", "SAP2000 Name", "SAFE Name"})

            Dim floorParamGuids As List(Of String) = New List(Of String)({floorEtabsGuidParameterGuid, floorSAP2000GuidParameterGuid, floorSAFEGuidParameterGuid, floorETABSLabelParameterGuid, floorETABSNameParameterGuid, floorSap2000NameParameterGuid, floorSAFENameParameterGuid})
            Dim floorParamOk As Boolean = CreateSpecificCategoryParameters(SharedParametersFile,
                                                                           BuiltInCategory.OST_Floors,
                                                                           "ZENLELIX_PARAMETERS_FLOORS", floorParamNames, floorParamGuids)

            Dim wallParamNames As List(Of String) = New List(Of String)(
            {"ETABS GUID", "SAP2000 GUID", "SAFE GUID", "ETABS Label", "ETABS Name", "SAP2000 Name", "SAFE Name"})

            Dim wallParamGuids As List(Of String) = New List(Of String)({wallEtabsGuidParameterGuid, wallSAP2000GuidParameterGuid, wallSAFEGuidParameterGuid, wallETABSLabelParameterGuid, wallETABSNameParameterGuid, wallSap2000NameParameterGuid, wallSAFENameParameterGuid})
            Dim wallParamOk As Boolean = CreateSpecificCategoryParameters(SharedParametersFile,
                                                                          BuiltInCategory.OST_Walls,
                                                                          "ZENLELIX_PARAMETERS_WALLS", wallParamNames, wallParamGuids)

            ' And on Booleans evaluates all four, and every category was already attempted above,
            ' so a failure in one does not stop the others from being bound.
            Return frameParamOk And columnParamOk And floorParamOk And wallParamOk


        Catch ex As Exception
            ' An exception anywhere resets the flag so later code does not rely on a
            ' half-registered shared file.
            SharedFileDefined = False
            Return False
        End Try

    End Function
    '
    Private Function CreateSpecificCategoryParameters(ByVal sharedParametersFile As DefinitionFile, ByVal bic As BuiltInCategory, _
                                                      ByVal groupName As String, _
                                                      ByVal parameterNames As List(Of String), _
                                                      ByVal guidStrings As List(Of String)) As Boolean
        '
        '
        Try
            '
            Dim sharedParameterGroup As DefinitionGroup = CreateGroupInSharedParameterFile(sharedParametersFile, groupName)
            ' A Nothing category set, when the document lacks the category, is not treated as an
            ' error: definitions are still created in the file, but BindCategory then skips
            ' binding.
            Dim catSet As CategorySet = CreateCategorySetForCategory(bic)
            For i As Integer = 0 To parameterNames.Count - 1
                Dim paramName As String = parameterNames.Item(i)
                Dim guidString As String = guidStrings.Item(i)
                ' A malformed GUID string, or a GUID list shorter than the name list, throws and
                ' is caught below, returning False; definitions already created for earlier
                ' indexes stay in the file and stay bound.
                Dim guid As New Guid(guidString)
                ' An empty name skips creation and binding, though its GUID string is still parsed
                ' first.
                If Not String.IsNullOrEmpty(paramName) Then
                    '
                    Dim sharedDefinition As Definition = Nothing
                    sharedDefinition = FindOrCreateGroupParameter(sharedParameterGroup, paramName, guid)
                    ' Each definition is bound as an instance parameter of the one category, so
                    ' every element of that category holds its own value.
                    BindCategory(catSet, sharedDefinition)
                    '
                End If
            Next
            Return True
            '
        Catch ex As Exception         '@Tested
            '
            Return False
            '
        End Try
        '
    End Function

    Private Function CreateSharedFileForZENLELIX(ByVal SharedFileName As String, ByRef SharedFileDefined As Boolean) As DefinitionFile
        'Note that I am going to set the name of the shared parameters file when I set ZenleLixFromRevit.txt
        '       Try to open the shared parameters file.  If it is not defined
        '       then create the file and make it the same as ZenleLixFromRevit.txt
        Try
            If Not IO.File.Exists(SharedFileName) Then
                ' An empty file is created when missing so the session can open it; Close releases
                ' the file handle before Revit reads the file.
                IO.File.Create(SharedFileName).Close()
            End If
            ' This changes the shared parameter file setting of the whole Revit session, not only
            ' of this document.
            pApplication.Application.SharedParametersFilename = SharedFileName
            CreateSharedFileForZENLELIX = pApplication.Application.OpenSharedParameterFile
            ' The flag is set only after the file was opened, so any exception above leaves it
            ' False and the caller skips all group creation.
            SharedFileDefined = True
        Catch ex As Exception
            SharedFileDefined = False
            Return Nothing
        End Try
        '
    End Function

    Private Function CreateGroupInSharedParameterFile(ByVal SharedParametersFile As DefinitionFile, ByVal GroupName As String) As DefinitionGroup

        ' Groups are looked up by name first, so repeated runs reuse an existing group instead of
        ' adding a duplicate.
        CreateGroupInSharedParameterFile = SharedParametersFile.Groups.Item(GroupName)
        '
        'Check if the group exists.  If its call returns Nothing, 
        'then Create a group in the Shared file using GroupName as the name 
        'of the group created.
        '
        If CreateGroupInSharedParameterFile Is Nothing Then
            ' In the found case the value already assigned to the function name is what the method
            ' returns when it ends.
            Return SharedParametersFile.Groups.Create(GroupName)
        End If
        '
    End Function
    ''' <summary>
    ''' Looks a definition up by name and creates it only when absent; an existing definition is
    ''' returned as it is, even if its GUID or type differs from what would have been created.
    ''' </summary>
    Private Function FindOrCreateGroupParameter(ByVal sharedParameterGroup As DefinitionGroup, ByVal ParameterName As String, ByVal parameterGUID As Guid) As Definition
        '
        FindOrCreateGroupParameter = sharedParameterGroup.Definitions.Item(ParameterName)
        '
        If FindOrCreateGroupParameter Is Nothing Then
            '
            Dim options = New ExternalDefinitionCreationOptions(ParameterName, ParameterType.Text)
            ' New definitions are text parameters shown in the UI but not editable by users,
            ' carrying the fixed GUID so every project that binds them shares one parameter
            ' identity.
            options.Visible = True
            options.UserModifiable = False
            options.GUID = parameterGUID
            Return sharedParameterGroup.Definitions.Create(options)
            '
        End If
        '
    End Function
    '
    Private Function CreateGroupAngleParameter(ByVal sharedParameterGroup As DefinitionGroup, ByVal ParameterName As String, ByVal parameterGUID As Guid) As Definition
        '
        CreateGroupAngleParameter = sharedParameterGroup.Definitions.Item(ParameterName)
        '
        If CreateGroupAngleParameter Is Nothing Then
            '
            Dim options = New ExternalDefinitionCreationOptions(ParameterName, ParameterType.Angle)
            ' Same find-or-create pattern as FindOrCreateGroupParameter, but a newly created
            ' definition stores an angle instead of text.
            options.Visible = True
            options.UserModifiable = False
            options.GUID = parameterGUID
            Return sharedParameterGroup.Definitions.Create(options)
            '
        End If
        '
    End Function

    Private Function CreateCategorySetForCategory(ByVal cat As BuiltInCategory) As CategorySet
        '
        Dim targetCategory As Category = pApplication.ActiveUIDocument.Document.Settings.Categories.Item(cat)
        ' Nothing is returned when the built-in category is absent from the document's settings,
        ' which makes the caller skip binding.
        If targetCategory Is Nothing Then
            Return Nothing
        End If
        '
        Dim categorySetNew As CategorySet = pApplication.Application.Create.NewCategorySet()
        ' The new set holds only this one category, so a binding made from it applies to that
        ' category alone.
        If categorySetNew Is Nothing Then
            Return Nothing
        End If
        '
        categorySetNew.Insert(targetCategory)
        '
        Return categorySetNew
        '
    End Function
    '
    Private Sub BindCategory(ByVal categories As CategorySet, ByVal sharedParameterDefinition As Definition)
        '
        If categories Is Nothing Or sharedParameterDefinition Is Nothing Then
            ' Or evaluates both tests; either missing part skips binding quietly rather than
            ' raising an error.
            Exit Sub
        End If
        '
        Dim instanceBindings As InstanceBinding = pApplication.Application.Create.NewInstanceBinding(categories)
        If instanceBindings Is Nothing Then
            Return
        End If
        '
        pApplication.ActiveUIDocument.Document.ParameterBindings.Insert(sharedParameterDefinition, instanceBindings)
        '
    End Sub
    ''' <summary>
    ''' Matches the first parameter whose trimmed definition name equals ParameterName ignoring
    ''' case, then writes text or a number parsed from the text. Returns True only when a write
    ''' succeeded or both old and new text are empty; an unchanged value returns False. changed is
    ''' only ever set to True, so callers must start it at False.
    ''' </summary>
    Friend Function AssignStringSharedParameter(ByVal Element As Element, ByVal ParameterName As String, ParameterString As String, Optional ByRef changed As Boolean = False) As Boolean
        '
        If Element Is Nothing Then Return False

        For Each param As Parameter In Element.Parameters
            '
            If String.Compare(Trim(param.Definition.Name), ParameterName, True) = 0 Then
                Dim success As Boolean = False
                Try
                    If param.StorageType = StorageType.String Then
                        Dim aValue As String = param.AsString()
                        If String.IsNullOrEmpty(aValue) AndAlso String.IsNullOrEmpty(ParameterString) Then Return True
                        ' The compare ignores case, so writing "abc" over "ABC" counts as
                        ' unchanged and nothing is written.
                        If String.Compare(aValue, ParameterString, True) <> 0 Then
                            success = param.Set(ParameterString)
                            If success Then changed = True
                        End If
                    ElseIf param.StorageType = StorageType.Double Then
                        Dim aValue As Double = param.AsDouble()
                        ' A text that is not a number throws and lands in the Catch, returning
                        ' False. Worked case: stored 2.50003 and text "2.5" differ by 0.00003,
                        ' under the 0.0001 tolerance, so nothing is written.
                        Dim sValue As Double = Double.Parse(ParameterString)
                        Dim tol As Double = 0.0001
                        If Math.Abs(aValue - sValue) > tol Then
                            success = param.Set(sValue)
                            If success Then changed = True
                        End If

                    End If

                Catch ex As Exception
                    Return False
                End Try
                ' Parameters of any other storage type arrive here with success False; the loop
                ' never looks past the first name match.
                Return success
            End If
        Next

        Return False

    End Function
    '
    Friend Sub AssignSharedParameter2(ByVal Elem As Element, ByVal ParameterName As String, ByVal ParameterString As String)

        ' Both the success flag and the change flag are discarded; call
        ' AssignStringSharedParameter directly when the outcome matters.
        Dim changed As Boolean
        AssignStringSharedParameter(Elem, ParameterName, ParameterString, changed)

        '
    End Sub
    '
    Friend Sub AssignETABSSAP2000orSAFENameOrLabel(ByVal Elem As Element, ByVal name As String, ByVal ETABSUniqueName As String)
        ' eUnknown is handled like the eFromSAP2000 case here, writing only the name parameter; an
        ' eFromETABS origin writes both the short label and the unique name. Any other enum value
        ' writes nothing.
        Select Case modImportNew.OriginatingProgramEnum
            Case eOriginatingProgram.eFromETABS
                AssignSharedParameter2(Elem, "ETABS Label", name)
                AssignSharedParameter2(Elem, "ETABS Name", ETABSUniqueName)

            Case eOriginatingProgram.eUnknown, eOriginatingProgram.eFromSAP2000
                AssignSharedParameter2(Elem, "SAP2000 Name", name)

            Case eOriginatingProgram.eFromSAFE
                AssignSharedParameter2(Elem, "SAFE Name", name)
        End Select


    End Sub
    '
    Friend Sub AssignETABSUniqueName(ByVal Elem As Element, ByVal name As String)

        ' Writes only for an eFromETABS origin; for every other origin the call does nothing.
        If modImportNew.OriginatingProgramEnum = eOriginatingProgram.eFromETABS Then
            AssignSharedParameter2(Elem, "ETABS Name", name)
        End If

    End Sub
    '
    Friend Function AssignETABSSAP2000orSAFEGUID(ByVal Elem As Autodesk.Revit.DB.Element,
                                                   ByVal aGuid As modVer3.StrGUIDS,
                                                   ByVal SetSharedParameter As Boolean, _
                                                   Optional ByVal guidsList As List(Of String) = Nothing) As Entity
        '
        'Set the EntityTiedToUniqueId for ETABS, SAP2000 or SAFE Guid
        '
        If Elem Is Nothing Or String.IsNullOrEmpty(aGuid.OriginatingGUID) Then Return Nothing
        '
        Try
            '
            Dim aEntity As Entity = SetGuidEntityTiedToUniqueId(Elem, aGuid.OriginatingGUID, guidsList)
            ' SetGuidEntityTiedToUniqueId only prepares the entity; attaching it here is what
            ' saves the GUIDs with the element, and doing so requires an open transaction.
            If aEntity IsNot Nothing Then
                Elem.SetEntity(aEntity)
            End If
            '
            If SetSharedParameter Then
                '
                Dim changed As Boolean
                ' eUnknown is grouped with eFromETABS for the GUID parameter, unlike
                ' AssignETABSSAP2000orSAFENameOrLabel, which groups it with eFromSAP2000.
                Select Case modImportNew.OriginatingProgramEnum
                    Case eOriginatingProgram.eUnknown, eOriginatingProgram.eFromETABS
                        AssignStringSharedParameter(Elem, "ETABS GUID", aGuid.OriginatingGUID, changed)

                    Case eOriginatingProgram.eFromSAP2000
                        AssignStringSharedParameter(Elem, "SAP2000 GUID", aGuid.OriginatingGUID, changed)

                    Case eOriginatingProgram.eFromSAFE
                        AssignStringSharedParameter(Elem, "SAFE GUID", aGuid.OriginatingGUID, changed)
                End Select
                '
                '
            End If
            ' The returned entity is the one just attached, or Nothing when the schema or one of
            ' its fields could not be obtained.
            Return aEntity
            '
        Catch ex As Exception        '@Tested
            ' A failure is recorded as a warning with the exception text instead of stopping the
            ' caller's loop, and Nothing is returned.
            AddWarning(ex.Message, 0, "store ETABS, SAP2000 or SAFE GUID")

            Return Nothing
        End Try
        '
    End Function
    '
    Friend Sub AssignDoubleSharedParameter(ByVal e As Element, ByVal ParameterName As String, ByVal v As Double)

        ' LookupParameter finds by name; a missing parameter is skipped, and the Boolean result of
        ' Set is not checked.
        Dim p As Parameter = e.LookupParameter(ParameterName)
        If p IsNot Nothing Then
            p.Set(v)
        End If

    End Sub
    '
    Friend Function SetIntegerParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
   ByVal newVal As Integer, ByRef changed As Boolean) As Boolean
        '
        changed = False
        '
        If elem Is Nothing Then
            ' changed was reset at the start, so it reads False on every False return; the checks
            ' run in order missing, wrong storage type, read-only.
            Return False
        End If
        '
        Dim param As Parameter = elem.Parameter(param_key)
        '
        If param Is Nothing Then
            Return False            '@Tested
        End If
        If param.StorageType <> StorageType.Integer Then
            Return False            '@Tested
        End If
        If param.IsReadOnly Then
            Return False            '@Tested
        End If
        '
        If param.AsInteger = newVal Then
            ' An equal value returns True without writing, so changed stays False and no model
            ' change is made.
            Return True
        End If

        Dim result As Boolean = param.Set(newVal)
        If result Then
            changed = True
        End If
        Return result

    End Function
    ''' <summary>
    ''' Returns the parameter's integer value after the attempted write, or -1 when the parameter is
    ''' missing, read-only or not an integer; a result that differs from newVal means the write did
    ''' not take effect.
    ''' </summary>
    Friend Function SetIntParameter(ByVal param As Parameter, ByVal newVal As Integer, ByRef changed As Boolean) As Integer
        '
        '
        changed = False
        If param Is Nothing OrElse param.IsReadOnly OrElse param.StorageType <> StorageType.Integer Then
            Return -1

        Else
            If param.AsInteger <> newVal Then
                Dim success As Boolean = param.Set(newVal)
                If success Then changed = True
            End If
        End If

        Return param.AsInteger

    End Function
    '
    Friend Function SetDoubleParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
ByVal newVal As Double, ByVal tol As Double, ByRef changed As Boolean) As Boolean
        '
        If elem Is Nothing Then Return False
        ' Delegates to the Parameter overload; a built-in parameter the element lacks arrives
        ' there as Nothing and gives False.
        Return SetDoubleParameter(elem.Parameter(param_key), newVal, tol, changed)
        '
    End Function
    '
    Friend Function LookupParamByName(ByVal elem As Element, ByVal paramName As String) As Parameter
        '
        If elem Is Nothing Then Return Nothing
        '
        'See if the family specific parametername exists
        For Each param As Parameter In elem.Parameters
            ' The element's parameter name is upper-cased and mapped to English before the
            ' case-insensitive compare, so a localized or "M_"-prefixed name on a family matches
            ' the English name passed in; the first match is returned.
            Dim pname As String = ImperialFamilyOrParameterName(UCase(param.Definition.Name))
            If String.Compare(pname, paramName, True) = 0 Then
                Return param
            End If
        Next

        Return Nothing


    End Function
    '
    Friend Function SetDoubleParameter(ByVal param As Parameter, _
        ByVal newval As Double, ByVal tol As Double, ByRef changed As Boolean) As Boolean
        '
        '
        changed = False
        ' The tolerance test comes before the read-only test, so a read-only parameter already
        ' close enough returns True. Example: tol 0.001, stored 2.0, new 2.0005; the difference
        ' 0.0005 is below tol, so True with no write.
        If param Is Nothing OrElse param.StorageType <> StorageType.Double Then
            Return False
            '
        ElseIf Math.Abs(param.AsDouble - newval) < tol Then
            '
            Return True
            '
        ElseIf param.IsReadOnly Then
            '
            Return False                                'Not settable
            '
        Else
            ' changed is set only when Set reports success; a False from Set is passed back
            ' unchanged.
            Dim result As Boolean = param.Set(newval)
            If result Then changed = True
            Return result
            '
        End If
        '
    End Function
    '
    Friend Sub WalkThroughBuiltInParameters(ByVal elem As Element)
        '
        'ONLY USED TO FIND THE BUILT IN PARAMETER
        '
        Dim params As ParameterSet = elem.Parameters
        For Each param As Parameter In params
            ' Parameters without a definition are skipped before their name is read.
            If param.Definition Is Nothing Then Continue For
            '
            Dim paramName As String = param.Definition.Name
            '
            'Definition can be cast to either InternalDefintion
            'or ExternalDefinition.  
            Dim builtInDef As InternalDefinition = TryCast(param.Definition, InternalDefinition)
            ' Only internal definitions carry a BuiltInParameter value; shared and project
            ' parameters give Nothing here and are skipped.
            If builtInDef Is Nothing Then Continue For
            '
            Dim paramBuiltIn As BuiltInParameter = builtInDef.BuiltInParameter
            Select Case param.StorageType
                Case StorageType.Integer
                    Dim pVal As Integer = param.AsInteger
                Case StorageType.Double
                    Dim pVal As Double = param.AsDouble
                Case StorageType.String
                    Dim pVal As String = param.AsString
                Case StorageType.ElementId
                    Dim pVal As ElementId = param.AsElementId
            End Select
            '
        Next
        '
        '
    End Sub
    '
    Friend Function SetIdParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
     ByVal id As ElementId, ByRef changed As Boolean) As Boolean
        '
        If elem Is Nothing Then
            Return False
        End If
        ' Delegates to the Parameter overload below, which returns False for a missing built-in
        ' parameter.
        Return SetIdParameter(elem.Parameter(param_key), id, changed)
        '
    End Function
    '
    Friend Function SetIdParameter(ByVal param As Parameter, _
             ByVal id As ElementId, ByRef changed As Boolean) As Boolean
        '
        changed = False
        '
        If param Is Nothing OrElse param.StorageType <> StorageType.ElementId Then
            Return False
            '
        End If
        '
        Dim currId As ElementId = param.AsElementId
        ' ElementId equality compares the ids, so an unchanged id returns True before the
        ' read-only check; a read-only parameter already holding id therefore counts as success.
        If id = currId Then                                 '@Tested
            changed = False
            Return True
            '
        End If

        If param.IsReadOnly Then Return False
        '
        Dim result As Boolean = param.Set(id)
        If result Then changed = True
        Return result
        '
    End Function
    '
    Friend Function SetStringParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
    ByVal newVal As String, ByRef changed As Boolean) As Boolean
        '
        If elem Is Nothing Then Return False
        ' Delegates to the Parameter overload below, which returns False for a missing built-in
        ' parameter.
        Return SetStringParameter(elem.Parameter(param_key), newVal, changed)
        '
    End Function
    '
    Friend Function SetStringParameter(ByVal param As Parameter, _
       ByVal newVal As String, ByRef changed As Boolean) As Boolean
        '
        changed = False
        '
        If param Is Nothing OrElse param.StorageType <> StorageType.String Then
            Return False
            '
        ElseIf param.AsString = newVal Then                         '@Tested
            ' VB string equality treats Nothing and an empty string as equal, so setting an empty
            ' parameter to Nothing or "" returns True without a write.
            Return True
            '
        ElseIf param.IsReadOnly Then
            Return False                                'Not settable
            '
        Else
            Dim result As Boolean = param.Set(newVal)
            If result Then changed = True
            Return result
            '
        End If
        '
    End Function

    Public Function CreateLoadCaseSubCategory(ByVal n As String) As ElementId

        Dim categories As Categories = pApplication.ActiveUIDocument.Document.Settings.Categories
        Dim cat As Category = categories.Item(BuiltInCategory.OST_LoadCases)
        ' Load case subcategories hang off the built-in Load Cases category; InvalidElementId
        ' comes back when the document has no such category.
        If cat Is Nothing Then Return ElementId.InvalidElementId

        Try
            ' Creating the subcategory changes the document and needs an open transaction; on
            ' success the id is cached by name in m_LoadCaseCategoryByNames, replacing any earlier
            ' entry for that name.
            Dim cCat As Category = categories.NewSubcategory(cat, n)
            m_LoadCaseCategoryByNames(n) = cCat.Id
            Return cCat.Id

        Catch e As Exception
            ' Any failure yields InvalidElementId and leaves the cache as it was, so callers test
            ' the id rather than catch an exception.
            Return ElementId.InvalidElementId
        End Try

    End Function
    Public Function CreateLoadCaseNature(ByVal n As String) As ElementId

        ' Unlike the subcategory helper this has no Try, so an exception from LoadNature.Create
        ' reaches the caller and the cache is not touched; on success the id is cached by name,
        ' replacing an earlier one.
        Dim id As ElementId = Autodesk.Revit.DB.Structure.LoadNature.Create(pApplication.ActiveUIDocument.Document, n).Id
        m_loadNatureIds(n) = id
        Return id
    End Function
    '
    Friend Function GetZenleLixXRevit2013GuidSchema() As Schema
        ' Only looked up, never created, so it returns Nothing unless a schema with this GUID is
        ' already loaded in the session.
        Return Schema.Lookup(New Guid(ZenleLixXRevit2013GuidSchemaGuidString))
    End Function

    Friend Function GetZenleLixXRevit2018GuidSchema(ByVal createIt As Boolean) As Schema

        Dim s As Schema = Schema.Lookup(New Guid(ZenleLixXRevit2018GuidSchemaGuidString))
        ' And evaluates both operands; a schema is built only when the lookup failed and the
        ' caller asked for creation, otherwise Nothing may be returned.
        If s Is Nothing And createIt Then
            s = CreateZenleLixXRevit2018GuidSchema()
        End If
        Return s
    End Function
    '
    Friend Function GetEvtaZoGuidSchema(ByVal createIt As Boolean) As Schema

        Dim s As Schema = Schema.Lookup(New Guid(EvtaZoGuidSchemaGuidString))
        ' Same pattern as the older schema; SetGuidEntityTiedToUniqueId always passes True, so the
        ' first entity write creates this schema.
        If s Is Nothing And createIt Then
            s = CreateEvtaZoGuidSchema()
        End If
        Return s
    End Function

    Private Function CreateZenleLixXRevit2018GuidSchema() As Schema
        '
        Try
            '
            Dim schemaBuilder As SchemaBuilder = New SchemaBuilder(New Guid(ZenleLixXRevit2018GuidSchemaGuidString))
            ' Anyone can read the entities, but with vendor-level write access only an add-in
            ' registered under the same vendor id may change them.
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public)
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor)
            schemaBuilder.SetVendorId("CSIX")

            '
            ' create field for custom data.
            schemaBuilder.AddSimpleField("RevitUniqueId", GetType(String)).SetDocumentation("A stored Revit Unique id identiying the Revit element this data applies to.")
            ' Stores one GUID string and an array of GUIDs beside the element's unique id; a
            ' registered schema cannot be altered, so this layout must stay as it is for this
            ' GUID.
            schemaBuilder.AddSimpleField("ETABSGuid", GetType(String)).SetDocumentation("A stored GUID value representing one originating ETABS GUID.")
            schemaBuilder.AddArrayField("ETABSGuids", GetType(String)).SetDocumentation("Several stored GUID values representing the originating ETABS GUIDs.")

            schemaBuilder.SetSchemaName("ZenleLixXRevitETABSGuidTiedToUniqueId")
            '
            Return schemaBuilder.Finish()
            '
        Catch ex As Exception        '@Tested
            '
            Return Nothing
            '
        End Try
        '
    End Function
    '
    Private Function CreateEvtaZoGuidSchema() As Schema
        '
        Try
            '
            Dim schemaBuilder As SchemaBuilder = New SchemaBuilder(New Guid(EvtaZoGuidSchemaGuidString))
            ' Same access rules as the older schema: public read, vendor-only write under the same
            ' vendor id.
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public)
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor)
            schemaBuilder.SetVendorId("CSIX")

            '
            ' create field for custom data.
            schemaBuilder.AddSimpleField("RevitUniqueId", GetType(String)).SetDocumentation("A stored Revit Unique id identiying the Revit element this data applies to.")
            ' SetGuidEntityTiedToUniqueId reads the fields by exactly these names, so renaming one
            ' makes it return Nothing whenever it needs that field.
            schemaBuilder.AddSimpleField("ETABSGuid", GetType(String)).SetDocumentation("A stored GUID value representing one originating ETABS GUID.")
            schemaBuilder.AddSimpleField("SAP2000Guid", GetType(String)).SetDocumentation("A stored GUID value representing one originating SAP2000 GUID.")
            schemaBuilder.AddSimpleField("SAFEGuid", GetType(String)).SetDocumentation("A stored GUID value representing one originating SAFE GUID.")
            schemaBuilder.AddArrayField("ETABSGuids", GetType(String)).SetDocumentation("Several stored GUID values representing the originating ETABS GUIDs.")

            schemaBuilder.SetSchemaName("ZenleLixXRevitETABSSAPSAFEGuidTiedToUniqueId")
            '
            Return schemaBuilder.Finish()
            '
        Catch ex As Exception
            '
            Return Nothing
            '
        End Try
        '
    End Function
    '
    Friend Function SetGuidEntityTiedToUniqueId(ByVal Elem As Autodesk.Revit.DB.Element,
                                             ByVal g As String,
                                             Optional ByVal guidsList As List(Of String) = Nothing) As Entity

        ' Creates the newer schema on first use; Nothing only when creation failed.
        Dim guidSchema As Schema = GetEvtaZoGuidSchema(True)
        If guidSchema Is Nothing Then Return Nothing

        ' Reusing an existing entity keeps GUIDs stored earlier for other originating programs,
        ' because only the current program's field is overwritten below.
        Dim aEntity As Entity = Elem.GetEntity(guidSchema)              'This returns an invalid entity if the entity does not exist
        Dim olderSchemaEtabsGuid As String = ""
        If aEntity Is Nothing OrElse Not aEntity.IsValid Then

            ' With no entity in the newer schema, an ETABS GUID held in older stored data is
            ' fetched so it can be carried into the fresh entity.
            olderSchemaEtabsGuid = RetrievePre2020SchemaETABSGUID(Elem)
            aEntity = New Entity(guidSchema)
        End If

        If aEntity Is Nothing Then Return Nothing
        '
        Dim uniqueIdField As Field = guidSchema.GetField("RevitUniqueId")
        If uniqueIdField Is Nothing Then Return Nothing
        ' The element's UniqueId is written on every call, so the entity always records which
        ' element it belongs to.
        aEntity.Set(Of String)(uniqueIdField, Elem.UniqueId)
        '
        Select Case OriginatingProgramEnum
            Case eOriginatingProgram.eFromETABS
                Dim ETABSGuidField As Field = guidSchema.GetField("ETABSGuid")
                If ETABSGuidField Is Nothing Then Return Nothing
                aEntity.Set(Of String)(ETABSGuidField, g)
            Case eOriginatingProgram.eFromSAP2000
                Dim SAP2000GuidField As Field = guidSchema.GetField("SAP2000Guid")
                If SAP2000GuidField Is Nothing Then Return Nothing
                aEntity.Set(Of String)(SAP2000GuidField, g)
            Case eOriginatingProgram.eFromSAFE
                Dim SAFEGuidField As Field = guidSchema.GetField("SAFEGuid")
                If SAFEGuidField Is Nothing Then Return Nothing
                aEntity.Set(Of String)(SAFEGuidField, g)
            ' eUnknown and any other value write no program field, leaving only the unique id and
            ' any carried-over GUID.
            Case Else

        End Select
        ' The carried-over GUID goes into the ETABS field only for a non-eFromETABS origin; with
        ' eFromETABS the new GUID was just written there and takes precedence. Example: an
        ' eFromSAP2000 import on an element with only older data fills both the SAP2000 field and
        ' the ETABS field.
        If Not String.IsNullOrEmpty(olderSchemaEtabsGuid) And Not OriginatingProgramEnum = eOriginatingProgram.eFromETABS Then
            Dim ETABSGuidField As Field = guidSchema.GetField("ETABSGuid")
            If ETABSGuidField Is Nothing Then Return Nothing
            aEntity.Set(Of String)(ETABSGuidField, olderSchemaEtabsGuid)
        End If


        ' The array field is set only for an eFromETABS origin with at least one entry in
        ' guidsList; otherwise an array already held by a reused entity is left as it was.
        If OriginatingProgramEnum = eOriginatingProgram.eFromETABS AndAlso
            guidsList IsNot Nothing AndAlso guidsList.Count >= 1 Then
            Dim ETABSGuidsField As Field = guidSchema.GetField("ETABSGuids")
            If ETABSGuidsField Is Nothing Then Return Nothing
            aEntity.Set(Of IList(Of String))(ETABSGuidsField, guidsList)

        End If

        ' The entity is returned unattached; the caller must call SetEntity on the element inside
        ' a transaction for it to be saved.
        Return aEntity
        '
    End Function

    Friend Function GetIntegerParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
ByRef answer As Integer) As Boolean
        '
        Dim param As Parameter = elem.Parameter(param_key)
        ' answer is left untouched when the parameter is missing or not an integer, so read it
        ' only after a True result.
        If param Is Nothing OrElse param.StorageType <> StorageType.Integer Then Return False
        '
        answer = param.AsInteger()
        Return True
        '
    End Function
    Friend Function GetDoubleParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
                                          ByRef answer As Double) As Boolean
        '
        Dim param As Parameter = elem.Parameter(param_key)
        ' Same contract as GetIntegerParameter, for a double value in Revit's internal units.
        If param Is Nothing OrElse param.StorageType <> StorageType.Double Then Return False
        '
        answer = param.AsDouble()
        Return True
        '
    End Function
    '
    Friend Function GetIdParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
                                          ByRef answer As ElementId) As Boolean
        '
        Dim param As Parameter = elem.Parameter(param_key)
        ' Same contract as GetIntegerParameter, for an element id value.
        If param Is Nothing OrElse param.StorageType <> StorageType.ElementId Then Return False
        '
        answer = param.AsElementId()
        Return True
        '
    End Function

    Friend Function GetDoubleParameter(ByVal elem As Element, ByVal param_name As String,
                                        ByRef answer As Double) As Boolean
        '
        Dim pSetIter As ParameterSetIterator = elem.Parameters.ForwardIterator
        ' Reset puts the iterator before the first parameter, so the first MoveNext lands on it.
        pSetIter.Reset()              '@Tested
        '
        param_name = ImperialFamilyOrParameterName(param_name)
        '
        While pSetIter.MoveNext()   '@Tested
            '
            Dim fParam As Object = pSetIter.Current
            ' The search name was mapped to English above, but definition names are compared as
            ' stored, so a localized name passed in finds the English-named parameter.
            If TypeOf fParam Is Parameter Then
                Dim param As Parameter = CType(fParam, Parameter)
                If String.Compare(param.Definition.Name, param_name, True) = 0 Then
                    If param.StorageType = StorageType.Double Then
                        answer = param.AsDouble()
                        Return True
                    End If
                    ' The first name match decides: a parameter with that name not stored as a
                    ' double gives False without looking further.
                    Return False
                End If
            End If
            '
        End While
        '
        Return False
        '
    End Function
    '
    Friend Function GetStringParameter(ByVal elem As Element, ByVal param_key As BuiltInParameter, _
                              ByRef answer As String) As Boolean
        '
        Dim param As Parameter = elem.Parameter(param_key)
        ' Same contract as GetIntegerParameter, for a string value; answer may still be Nothing on
        ' True when the parameter holds no text.
        If param Is Nothing OrElse param.StorageType <> StorageType.String Then Return False
        '
        answer = param.AsString()
        Return True
        '
    End Function
    Friend Function GetStringParameter(ByVal elem As Element, ByVal param_name As String, _
    ByRef answer As String) As Boolean
        '
        Dim pSetIter As ParameterSetIterator = elem.Parameters.ForwardIterator
        pSetIter.Reset()              '@Tested
        '
        While pSetIter.MoveNext()   '@Tested
            '
            Dim fParam As Object = pSetIter.Current
            If TypeOf fParam Is Parameter Then
                Dim param As Parameter = CType(fParam, Parameter)
                ' Unlike the double lookup, the name is not mapped, so it must equal the stored
                ' definition name, ignoring case; the first match decides the result.
                If String.Compare(param.Definition.Name, param_name, True) = 0 Then
                    If param.StorageType = StorageType.String Then
                        answer = param.AsString()
                        Return True
                    End If
                    Return False
                End If
            End If
            '
        End While
        '
        Return False
        '
    End Function
    Friend Function GetIndexOfThickestLayer(ByVal layers As IList(Of CompoundStructureLayer)) As Integer

        ' A missing or empty list returns 0.
        If layers Is Nothing OrElse layers.Count = 0 Then Return 0
        Dim index = 0
        For i As Integer = 0 To layers.Count - 1
            ' Strict less-than keeps the first of equal widths: widths 0.1, 0.3, 0.3 give index 1.
            If layers.Item(index).Width < layers(i).Width Then index = i
        Next

        Return index
    End Function

    Friend Sub GetProjectFloorTypes()
        '
        'Used with import or synch
        'Get the floor types and assign default floor types from the exr file
        '
        AvailableFloorTypes = New SortedDictionary(Of String, FloorType)(StringComparer.OrdinalIgnoreCase)
        ' Both defaults are cleared and refilled by the scan below; each stays Nothing when no
        ' floor type qualifies.
        DefaultSlabFloorType = Nothing
        DefaultDeckFloorType = Nothing
        '
        Dim famTypes As ICollection(Of ElementId) = GetElementsOfClass(GetType(FloorType))
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each elId As ElementId In famTypes
            '
            Dim ff As FloorType = TryCast(doc.GetElement(elId), FloorType)
            ' Types are keyed by name ignoring case; a later type whose name differs only in case
            ' replaces the earlier one.
            If ff Is Nothing Then Continue For
            '
            AvailableFloorTypes(ff.Name) = ff
            '
            'Get the default composite deck floor type
            '
            If DefaultDeckFloorType Is Nothing Then
                ' The first composite-deck type in collector order that is not a foundation slab
                ' becomes the deck default; later ones only go into the dictionary.
                If FloorTypeIsCompositeDeck(ff) AndAlso Not ff.IsFoundationSlab Then
                    DefaultDeckFloorType = ff
                End If                  '@Tested
            End If                      '@Tested
            '
            'Get the default single material non-composite deck floor type
            '
            If DefaultSlabFloorType Is Nothing Then
                If Not FloorTypeIsCompositeDeck(ff) AndAlso Not ff.IsFoundationSlab Then
                    ' The first non-composite, non-foundation type that passes the layer tests
                    ' below becomes the slab default.
                    Dim cs As CompoundStructure = ff.GetCompoundStructure()
                    Dim layers As IList(Of CompoundStructureLayer) = If(cs IsNot Nothing,
                                                                                  cs.GetLayers(), Nothing)
                    Dim deckLayerIndex = GetIndexOfDeckLayer(layers)
                    Dim structuralLayerIndex = GetIndexOfStructuralLayer(layers)
                    ' A slab here means the layer helpers report no deck layer (-1) and a
                    ' structural layer present.
                    If deckLayerIndex = -1 And structuralLayerIndex <> -1 Then              'It is a slab

                        Dim matId As Integer = layers(structuralLayerIndex).MaterialId.IntegerValue
                        ' An id of -1 is the invalid element id, meaning no material is assigned;
                        ' such a layer is accepted, as is one whose material is in the concrete
                        ' materials map, and any other material is passed over.
                        If matId = -1 _
                            OrElse modImportNew.m_concreteMaterialsByIdMap.ContainsKey(matId) Then
                            DefaultSlabFloorType = ff
                        End If
                    End If                      '@Tested
                    '
                End If                      '@Tested
                '
            End If                          '@Tested
            '
        Next
        '
    End Sub
    '
    Friend Sub GetProjectWallTypes()
        '
        'Used with synch and import
        'Get the wall types and assign default wall types from the exr file
        '
        AvailableWallTypes = New SortedDictionary(Of String, WallType)(StringComparer.OrdinalIgnoreCase)
        '
        Dim famTypes As ICollection(Of ElementId) = GetElementsOfClass(GetType(WallType))
        '
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        '
        For Each elId As ElementId In famTypes
            ' Non-WallType elements are skipped; no default wall type is chosen, unlike the floor
            ' scan.
            Dim ff As WallType = TryCast(doc.GetElement(elId), WallType)
            If ff Is Nothing Then Continue For
            ' Keyed by name ignoring case, so a later type whose name differs only in case
            ' replaces the earlier one.
            AvailableWallTypes(ff.Name) = ff
        Next
        '
    End Sub

End Module
