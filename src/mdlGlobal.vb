' Holds the shared state for exporting SAF data and builds the row filter that the export uses.
' SetFilter writes tmpFilter from me_Selection, or else from the object's own filter.
' InitRowObject then picks the row and related objects, and it can rename the ID column in that
' filter, so SetFilter must run first. MakeFilter, FieldExist, SetFlags and WriteLog are separate
' helpers. WriteLog's log path depends on me_FileName. Option Compare Text makes every =, Like and
' InStr comparison below case-insensitive.
Option Compare Text
Option Explicit On
Option Strict On
Imports Mellaria.SAF
Imports System.IO

Module mdlGlobal
	Public Settings As New SAFShared.SAFSettings
    ''' <summary>
    ''' Holds the SAFType of the last RowObject chosen by InitRowObject.
    ''' </summary>
    Public mRowObjectType As String = ""
    ''' <summary>
    ''' Changes only when InitRowObject finds a related object, so otherwise it keeps the type from
    ''' an earlier call.
    ''' </summary>
    Public mRObjectType As String = ""
	Public AcceptIgnore As Boolean
	Public isBPSTATEMENT As Boolean
	Public isDPAMOVEMENT As Boolean
	Public mDefaultTemplate As String = ""

	Public mCallback As SAFTypeLibNET.ISAFCallback
	Public bOpenFile As Boolean


    Enum ExportType
        eExcel
        eText
    End Enum

    Public TempPath As String
    ''' <summary>
    ''' SetFilter reads this as an Integer array, a number or a ready-made filter string; Nothing
    ''' means the object's own filter is used.
    ''' </summary>
    Public me_Selection As Object

    ''' <summary>
    ''' Returns False instead of raising when Process.Start fails, for example when the file does
    ''' not exist.
    ''' </summary>
    Public Function ShellExecute(ByVal fileName As String) As Boolean
        On Error GoTo ErrHandle

        Dim process As System.Diagnostics.Process = System.Diagnostics.Process.Start(fileName)

        ShellExecute = True
        Exit Function
ErrHandle:
        ShellExecute = False
    End Function

    ''' <summary>
    ''' Sets the module field tmpFilter rather than returning a value. An array selection {3,7}
    ''' gives "ID IN (3,7)", and the number 5 gives "ID=5".
    ''' </summary>
    Public Sub SetFilter(ByRef me_SAFObject As SAFTypeLibNET.ISAFObject)
        Dim tmp As String = ""
        On Error Resume Next

        If Not IsNothing(me_Selection) Then
            If IsArray(me_Selection) Then
                Dim mArr() As String = (From c As Integer In CType(me_Selection, Integer()) Select s = c.ToString).ToArray
                tmpFilter = Join(mArr, ",")

                tmpFilter = "ID IN (" & tmpFilter & ")"
            ElseIf IsNumeric(me_Selection) Then
                tmpFilter = "ID=" & CType(me_Selection, String)
            Else
                tmpFilter = CType(me_Selection, String)
            End If
        Else
            tmpFilter = me_SAFObject.Filter
            ' A brace in the filter means the object's own filter text is not used directly: every
            ' record is walked instead and its ids are listed. The walk moves the object's cursor
            ' and leaves it at EOF.
            If InStr(tmpFilter, "{") > 0 Then
                bTryToReplaceFilter = True
                me_SAFObject.FirstRec()
                Do While Not me_SAFObject.EOF
                    tmp = tmp & "," & CType(me_SAFObject.Field("id"), String)
                    me_SAFObject.NextRec()
                Loop
                If tmp <> "" Then
                    tmpFilter = "ID IN (" & Mid(tmp, 2) + ")"
                Else
                    ' When no records are found, the filter becomes "1=0", which matches no rows,
                    ' rather than an empty filter, which would match all of them.
                    tmpFilter = "1=0"
                End If
            Else

                ' The report-filter attribute is joined with " And " only when the base filter is
                ' non-empty, so an empty base gives just the attribute.
                If CStr(me_SAFObject.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttribute_ReportFilter)) <> "" Then
                    tmpFilter = tmpFilter & If(tmpFilter = "", "", " And ") & _
                                 CStr(me_SAFObject.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttribute_ReportFilter))
                End If
            End If
        End If

        If me_SAFObject.SAFType = "WDocumentRow" Then
            ' This match is case-insensitive, so a source filter beginning "wdocument.docname"
            ' also qualifies and gets appended.
            If CStr(me_SAFObject.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttribute_SourceFilter)) Like "WDOCUMENT.DOCNAME*" Then
                If tmpFilter <> "" Then
                    tmpFilter = tmpFilter & " and " & CStr(me_SAFObject.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttribute_SourceFilter))
                Else
                    tmpFilter = CStr(me_SAFObject.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttribute_SourceFilter))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts an array selection to a filter such as "ID IN (4,9)" for {4,9}. An empty array,
    ''' Nothing or a single value type gives "".
    ''' </summary>
    Public Function MakeFilter(ByVal Selection As Object) As String
        Dim tmp As String = ""
        Dim e As String
        On Error GoTo ErrHandle

        If Not IsNothing(Selection) Then
            If IsReference(Selection) Or IsArray(Selection) Then
                For Each e In (CType(Selection, Array))
                    tmp = tmp & "," & CStr(e)
                Next e
                If Len(tmp) > 0 Then
                    tmp = "ID IN (" & Mid(tmp, 2) + ")"
                End If
            Else
            End If
        End If

        MakeFilter = tmp
ErrHandle:
    End Function

	Public Sub InitTempFile()
		'Создание временной папки
		TempPath = SAF.ServFunctions.SAFServFunctions.GetSAFTempPath()
	End Sub

	''' <summary>
	''' RowObject and RObject are ByRef and are not cleared first, so a branch that never assigns
	''' RObject leaves the caller's value in place. Because errors are resumed, a missing field also
	''' leaves values unchanged.
	''' </summary>
	Public Sub InitRowObject(ByVal OB As SAFTypeLibNET.ISAFObject, ByRef RowObject As SAFTypeLibNET.ISAFObject, ByRef RObject As SAFTypeLibNET.ISAFObject)
		On Error Resume Next
		Dim OField1 As SAFTypeLibNET.ISAFField
		Dim OField2 As SAFTypeLibNET.ISAFField
		Dim S As SAFTypeLibNET.ISAFObject

		S = OB

		Select Case S.SAFType
			Case "GRArticle", "GRCompany", "GRProject", "GRDepartment", _
				"DRStore", "BRAccount", "GARegister1", "GARegister2", _
				"GARegister4", "GARegister3", "GARegister5", _
				"GBRegister1", "GBRegister2", "GBRegister3", _
				"GBRegister4", "GBRegister5", "EREmploye", "WRPerson"
				'Справочники
				RowObject = OB

			Case "GRArticleCat", "GRCompanyCat", "GRProjectCat", _
				"GRDepartmentCat", "DRStoreCat", "BRAccountCat", _
				"GRPriceList", "GRCPriceList", "GARegister1Cat", _
				"GARegister2Cat", "GARegister4Cat", "GARegister3Cat", _
				"GARegister5Cat", "GBRegister1Cat", "GBRegister2Cat", _
				"GBRegister3Cat", "GBRegister4Cat", "GBRegister5Cat", _
				"EREmployeCat"
				'Каталоги
				RowObject = OB
				' A catalog's related object is the field named after its type plus "Rel", e.g.
				' "GRArticleCat" reads "GRArticleCatRel".
				RObject = CType(S.Field(CStr(S.SAFType & "Rel")), SAFTypeLibNET.ISAFObject)

			Case "DRPositionCat"
				RowObject = OB
				RObject = CType(S.Field("DRPositionArtCat"), SAFTypeLibNET.ISAFObject)
			Case "MRWorkCentre"
				RowObject = OB
				RObject = CType(S.Field("MRResource"), SAFTypeLibNET.ISAFObject)
			Case "MOOperation"
				RowObject = OB
				RObject = CType(S.Field("MOCompletion"), SAFTypeLibNET.ISAFObject)
			Case Else
				' For reports and booking types, the row object is the first field whose
				' LinkAttributes equals 8193 exactly, and the related object is the first such
				' field inside that row object.
				If SAF.ServFunctions.SAFServFunctions.isReport(OB.SAFConnect, OB, "") Or S.SAFType = "BPBooking" Or S.SAFType = "BBooking" Then
                    For Each OField1 In S.Fields
                        If CInt(OField1.LinkAttributes) = 8193 Then
                            If S.SAFType = "VPSettlements" And OField1.Name = "VPSettlDoc" Then
                                GoTo SKIP
                            ElseIf S.SAFType = "VPInvoicesMadeOut" Then
                                RowObject = CType(S.Field("VPIMadeOutDoc"), SAFTypeLibNET.ISAFObject)
                            Else
                                RowObject = CType(S.Field(OField1.Name), SAFTypeLibNET.ISAFObject)
                            End If
                            ' A single-id filter is retargeted to the link property, so "ID=12"
                            ' becomes "<link name>=12". Replace changes every "ID" in the string.
                            If tmpFilter Like "ID=*" Then tmpFilter = Replace(tmpFilter, "ID", RowObject.LinkProperty.Name)
                            For Each OField2 In RowObject.Fields
                                If CInt(OField2.LinkAttributes) = 8193 Then
                                    ' The statement-row fields stop the inner search without
                                    ' becoming RObject.
                                    If OField2.Name <> "BPSTATEMENTROW" And OField2.Name <> "WPSTATEMENTROW" Then
                                        RObject = CType(RowObject.Field(OField2.Name), SAFTypeLibNET.ISAFObject)
                                    End If
                                    Exit For
                                End If
                            Next OField2
                            ' Only the first matching field is used; later 8193 links are ignored.
                            Exit For
                        End If
SKIP:
                    Next OField1
                Else
                    RowObject = OB
                    If S.SAFType <> "GDocument" Then
                        For Each OField1 In RowObject.Fields
                            ' Unlike the exact match above, this is a bit test: any LinkAttributes
                            ' value that contains every bit of 8194 qualifies.
                            If (CInt(OField1.LinkAttributes) And 8194) = 8194 Then
                                ' For CD types the detail object is always CADOCROW, whichever
                                ' field first matched.
                                If S.SAFType Like "CD*" Then
                                    RObject = CType(RowObject.Field("CADOCROW"), SAFTypeLibNET.ISAFObject)
                                Else
                                    RObject = CType(RowObject.Field(OField1.Name), SAFTypeLibNET.ISAFObject)
                                End If
                                Exit For
                            End If
                        Next OField1
                    End If
                End If
		End Select
		S = Nothing

		' If no branch set a row object, the object itself is used, so RowObject is never Nothing
		' when its type is read.
		If RowObject Is Nothing Then
			RowObject = OB
		End If
		mRowObjectType = RowObject.SAFType
		If Not (RObject Is Nothing) Then
			mRObjectType = RObject.SAFType
		End If
	End Sub

	''' <summary>
	''' Three table names, matched case-insensitively, get both the N1 and 1:1 link flags; every
	''' other table gets N1 only.
	''' </summary>
	Public Function SetFlags(ByVal TableName As String, Optional ByVal Level As Integer = 1) As ctlExcel.enuFPickerFlags
		On Error Resume Next
		If TableName = "WRPerson" Or TableName = "ERPerson" Or TableName = "GRARTCOMPLETION" Then
			SetFlags = ctlExcel.enuFPickerFlags.efpLinkN1 Or ctlExcel.enuFPickerFlags.efpLink11
			Exit Function
		End If

		SetFlags = ctlExcel.enuFPickerFlags.efpLinkN1
	End Function

	''' <summary>
	''' Walks a dotted path, e.g. "A.B.C": it moves to the object in field A, then to field B of
	''' that object, and finally checks that C exists there.
	''' </summary>
	Public Function FieldExist(ByVal FieldName As String, ByVal RowObject As SAFTypeLibNET.ISAFObject) As Boolean
		Dim tmpS As String
		Dim tmpO As SAFTypeLibNET.ISAFObject

		tmpO = RowObject
		tmpS = FieldName

        Do While InStr(tmpS, ".") > 0
            Dim partName As String = Left(tmpS, InStr(tmpS, ".") - 1)
            tmpS = Right(tmpS, Len(tmpS) - InStr(tmpS, "."))
            On Error Resume Next
            tmpO = CType(tmpO.Field(partName), SAFTypeLibNET.ISAFObject)
            ' A path segment that cannot be resolved returns False. Because errors are resumed, a
            ' failing Exists check also leaves the default False.
            If Err.Number <> 0 Then
                FieldExist = False
                Exit Function
            End If
        Loop

        FieldExist = tmpO.Fields.Exists(tmpS)
	End Function

    Public Sub WriteLog(ByVal LogText As String)
        On Error Resume Next
        ' Appends to "<me_FileName>.errors.txt", so me_FileName must be set first. The timestamp
        ' is written directly before the text with no separator.
        Dim errorFile As New StreamWriter(me_FileName & ".errors.txt", True)
        errorFile.WriteLine(VB6Helper.VB6Helper.Vb6Format(Now, "dd.mm HH:MM:SS") & LogText)

        errorFile.Close()
    End Sub

    Public bTryToReplaceFilter As Boolean
    Public me_FileName As String
    ''' <summary>
    ''' Written by SetFilter and possibly rewritten by InitRowObject; it holds a filter expression,
    ''' such as "ID IN (...)", for the export.
    ''' </summary>
    Public tmpFilter As String = ""
    Public eExportType As ExportType
    Public aFormats() As String
End Module
