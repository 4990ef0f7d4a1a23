' Stand-in for the SAF host's plug-in interfaces (Mellaria.SAF.SAFPluginNET): what a plug-in
' implements and what the host reads of it.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFPluginNET

    Public Interface ISAFPluginNET
        Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.safEnglishLang) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean
        Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property Mode As String
        Property IsNETPlugin As Boolean
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

End Namespace
