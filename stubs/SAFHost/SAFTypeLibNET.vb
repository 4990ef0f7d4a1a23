' Stand-in for the SAF host's type library (Mellaria.SAF.SAFTypeLibNET): the interfaces and enums
' that the plug-in uses, with only the members it calls. SQLiteServer.vb implements the interfaces.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    ''' <summary>3, 4 and 5 are real languages; UIStrings uses them as column numbers.</summary>
    Public Enum SAFLanguageEnum
        Auto = 0
        laCurrent = 1
        SAFLanguage = 2
        safEnglishLang = 3
        safEstonianLang = 4
        safRussianLang = 5
        slngSingular = 6
        SAFENU = 7
    End Enum

    Public Enum SAFPluginTypeEnum
        safIEType_ForSAFExport = 1
    End Enum

    Public Enum SAFRecordSetType
        ssnNone
        SAFDialogRecordset
        SAFListRecordset
        SAFCliRecordSet
        SAFRSTDefault
    End Enum

    ''' <summary>The numbers of VB's MsgBox styles.</summary>
    Public Enum SAFMsgBoxStyle
        bsOK = 0
        vbAbortRetryIgnore = 2
        msAbortRetryIgnore = 2
        vbYesNo = 4
        msMsgCritical = 16
        vbQuestion = 32
        vbExclamation = 48
        vbInformation = 64
        msMsgInformation = 64
    End Enum

    ''' <summary>The numbers of VB's MsgBox results (and of WinForms' DialogResult).</summary>
    Public Enum SAFMsgBoxResult
        vbRetry = 4
        msRetry = 4
        vbIgnore = 5
        msIgnore = 5
        vbNo = 7
    End Enum

    Public Enum enuSAFNotifies
        ntfBegin
        ntfInfo
        ntfUpdateData
        msMessage
        msExist
        msValue
    End Enum

    Public Enum ISAFObjectAttributeEnum
        SAFObjAttribute_ReportFilter
        SAFObjAttribute_SourceFilter
    End Enum

    Public Enum ISAFFieldAttributeEnum
        faAddable
        faHidden
        faSystem
    End Enum

    ''' <summary>The link kinds of the data dictionary.</summary>
    Public Enum LinkAttributeEnum
        ReportRows = 8193
        DocumentRows = 8194
        LinkN1 = 16384
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindForward
        Safdown
    End Enum

    Public Module SAFFieldTypes
        ''' <summary>The field type of a link field; a plain column has type 0.</summary>
        Public Const ftMemo As Integer = 1
    End Module

    Public Interface ISAFCallback
        Function MsgBox(ByVal Level As Integer, ByVal Prompt As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult
        Function Notify(ByVal Level As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean
        Function InputBox(ByVal Level As Integer, ByVal Params As ISAFParams, ByVal Style As SAFMsgBoxStyle, ByVal Title As String) As Boolean
    End Interface

    Public Interface ISAFServer
        ''' <summary>Source is a type name, or an SQL text starting with "select".</summary>
        Function InitObject(ByVal Source As String, ByVal Order As String, ByVal Filter As String, ByVal Fields As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
        Function NewObject(ByVal SAFType As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        ReadOnly Property SAFConnect As ISAFConnect
        Function Translate(ByVal Text As String, ByVal FromLang As SAFLanguageEnum, ByVal ToLang As SAFLanguageEnum) As String
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property SAFUser As SAFUser
        ReadOnly Property UserID As Integer
        Function GetUserOption(ByVal UserID As Integer, ByVal Category As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object
        Sub SetUserOption(ByVal UserID As Integer, ByVal Category As String, ByVal Name As String, ByVal Value As Object, ByVal AllUsers As Boolean)
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFType As String
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property Order As String
        Property Filter As String
        ''' <summary>A column's value, or for a link field the linked object; Nothing at EOF.</summary>
        Property Field(ByVal Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property Attributes(ByVal Attribute As ISAFObjectAttributeEnum) As Object
        ''' <summary>The field of these rows that links them to the record they belong to.</summary>
        ReadOnly Property LinkProperty As ISAFField
        ReadOnly Property EOF As Boolean
        ReadOnly Property Count As Integer
        Sub FirstRec()
        Sub NextRec()
        Function Execute(ByVal Command As String, ByVal Params As ISAFParams, ByVal Flags As Integer) As String
        Function Find(ByVal Criteria As String, ByVal Direction As SAFFindDirectionEnum) As Boolean
        Sub AddNew()
        Sub Update()
        Sub Delete()
        Sub Requery(ByVal KeepPosition As Boolean, ByVal Async As Boolean, ByVal Reload As Boolean)
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
        Default ReadOnly Property Item(ByVal Name As String) As ISAFField
        Function Exists(ByVal Name As String) As Boolean
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property ftype As Integer
        ReadOnly Property LinkAttributes As LinkAttributeEnum
        ReadOnly Property Attributes(ByVal Attribute As ISAFFieldAttributeEnum) As Object
    End Interface

    Public Class SAFUser
        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
        Public ReadOnly Property Name As String
    End Class

End Namespace
