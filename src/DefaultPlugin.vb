' Describes two export plug-ins to the SAF plug-in host and builds them on request. Constructing
' the class loads the UI strings first. After that, PluginTypes returns one descriptor for the
' Excel export and one for the text export, each with the SAF type names it accepts and a
' description per language. CreatePlugin writes the requested language into the shared
' SAFServFunctions.SAFLang setting and then returns a new ExcelExport or TextExport. Because that
' setting is shared, the most recent CreatePlugin call decides its value. Option Compare Text
' makes the Select Case on the plug-in name ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFPluginNET
Imports System.Collections.Generic

''' <summary>
''' Both interface members are declared Private with Implements. The host can therefore call
''' CreatePlugin and PluginTypes only through an ISAFPluginNET reference, not through a variable
''' typed as DefaultPlugin.
''' </summary>
Public Class DefaultPlugin
    Implements ISAFPluginNET

    ''' <summary>
    ''' The string load runs on every construction, so creating several DefaultPlugin objects
    ''' repeats it. Because a constructor finishes before any instance method runs, the strings are
    ''' already loaded when CreatePlugin builds an export through this object.
    ''' </summary>
    Public Sub New()
        Call Mellaria.SAF.SAFExcelNET.UIStrings.LoadSAFStrings() 'Tolgib failist väärtused kirja globaalmuutujatesse
    End Sub

    ''' <summary>
    ''' Klassi loomise meetod
    ''' </summary>
    ''' <param name="Name">Loodava klassi nimi (võrdub PlugIn nimega)</param>
    Private Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.safEnglishLang) As SAFPluginNET.ISAFImportExportNET Implements SAFPluginNET.ISAFPluginNET.CreatePlugin
        ' Starts as Nothing, so a name that matches neither case label falls through and the
        ' method returns Nothing instead of raising. A caller that uses the result without
        ' checking it would fail with a null reference.
        Dim tmpClass As SAFPluginNET.ISAFImportExportNET = Nothing
        ' Auto is turned into English here rather than stored as it is, so this method never
        ' writes Auto into SAFLang. The language is set before the name is looked at, so even an
        ' unknown name that returns Nothing still changes the shared setting.
        If Language = SAFTypeLibNET.SAFLanguageEnum.Auto Then
            ServFunctions.SAFServFunctions.SAFLang = SAFTypeLibNET.SAFLanguageEnum.safEnglishLang
        Else
            ' Any other value is copied straight into the shared setting, including the default
            ' safEnglishLang when the argument is left out. It is written before the Select, so
            ' the value is already in place when New ExcelExport or New TextExport runs below.
            ServFunctions.SAFServFunctions.SAFLang = Language
        End If

        ' Option Compare Text makes this match ignore case: "textexport" or "TEXTEXPORT" selects
        ' TextExport. The full ClassName that PluginTypes reports, such as
        ' "SAFExcelNET.TextExport", matches neither label and yields Nothing. Only the part after
        ' the dot equals a case label here.
        Select Case Name
            Case "ExcelExport"
                ' A new instance is built on every call and nothing is cached, so two calls with
                ' the same name return two separate objects. Each new export needs a matching
                ' label here as well as a descriptor in PluginTypes.
                tmpClass = New ExcelExport
            Case "TextExport"
                tmpClass = New TextExport
        End Select
        Return tmpClass
    End Function

    ''' <summary>
    ''' Builds the descriptor set from scratch on every call, so the caller owns the returned
    ''' HashSet and its contents and can change them without affecting later calls. Two descriptors
    ''' are added, Excel first and text second, but a HashSet does not promise that order when it is
    ''' enumerated.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of SAFPluginNET.IPluginTypeInfoNET) Implements SAFPluginNET.ISAFPluginNET.PluginTypes
        Dim pti As HashSet(Of SAFPluginNET.IPluginTypeInfoNET) = New HashSet(Of SAFPluginNET.IPluginTypeInfoNET)
        ' Typed as the interface so one variable can hold each descriptor in turn. Pointing it at
        ' the second object later leaves the first object, already referenced by the set,
        ' unchanged.
        Dim tmpPluginInfo As SAFPluginNET.IPluginTypeInfoNET

        ' Each descriptor needs its own new object because the set keeps the reference. Reusing
        ' one object and overwriting its fields would also change the entry that was already
        ' added.
        tmpPluginInfo = New SAFPluginNET.PluginTypeInfoNET
        With tmpPluginInfo
            ' The ClassToReplace value below is the same type name with SAFExcel in place of
            ' SAFExcelNET. The text after the dot, ExcelExport, is the label CreatePlugin matches,
            ' so a rename must be made in both places.
            .ClassName = "SAFExcelNET.ExcelExport"
            .ClassToReplace = "SAFExcel.ExcelExport"
            ' Both descriptors use this export plug-in type. They differ only in ClassName,
            ' ClassToReplace and Description, because their SupportedSAFTypes lists hold the same
            ' names.
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.safIEType_ForSAFExport
            ' A new set is assigned before any Add, so the names go into a collection that belongs
            ' to this descriptor alone. HashSet(Of String) built this way uses the default
            ' comparer, which is ordinal and case-sensitive whatever Option Compare Text says. For
            ' example, a lookup for "ddmovement" would not find "DDMOVEMENT". Adding a name that
            ' is already present does nothing harmful: Add just returns False.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("CPMovement")
            .SupportedSAFTypes.Add("CPReport")
            .SupportedSAFTypes.Add("CRCapitalAssets")
            .SupportedSAFTypes.Add("CRCapitalAssetsCat")
            .SupportedSAFTypes.Add("BPBudget")
            .SupportedSAFTypes.Add("BPGLedger")
            .SupportedSAFTypes.Add("BPBalance")
            .SupportedSAFTypes.Add("BPBooking")
            .SupportedSAFTypes.Add("BPFlow")
            .SupportedSAFTypes.Add("BPStatement")
            .SupportedSAFTypes.Add("DPAMovement")
            .SupportedSAFTypes.Add("DPInventoryB")
            .SupportedSAFTypes.Add("SPShipment")
            .SupportedSAFTypes.Add("VPBalanceVoucher")
            .SupportedSAFTypes.Add("VPInvoicesMadeOut")
            .SupportedSAFTypes.Add("VPPassbook")
            .SupportedSAFTypes.Add("VPSettlements")
            .SupportedSAFTypes.Add("VPBalanceDebt")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompanyPriceCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRBankAccount")
            .SupportedSAFTypes.Add("GRBarCode")
            .SupportedSAFTypes.Add("GRComment")
            .SupportedSAFTypes.Add("GRCommentType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRFilter")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GRReport")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRTermDelivery")
            .SupportedSAFTypes.Add("GRTermPayment")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("VRCashDesk")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("BDBookingO")
            .SupportedSAFTypes.Add("GDocument")
            ' Casing varies across entries: DDCOSTINVD and DDMOVEMENT are upper case after the
            ' prefix, while DDProduction and DDOrder are mixed case. Because the set compares
            ' exactly, each entry matches only its own spelling.
            .SupportedSAFTypes.Add("DDCOSTINVD")
            .SupportedSAFTypes.Add("DDMOVEMENT")
            .SupportedSAFTypes.Add("DDProduction")
            .SupportedSAFTypes.Add("PDINVOICE")
            .SupportedSAFTypes.Add("PDORDER")
            .SupportedSAFTypes.Add("PDRECEIPTD")
            .SupportedSAFTypes.Add("SDCONSIGNMD")
            .SupportedSAFTypes.Add("SDExpenseD")
            .SupportedSAFTypes.Add("SDINVOICE")
            .SupportedSAFTypes.Add("SDORDER")
            .SupportedSAFTypes.Add("VDBalanceDoc")
            .SupportedSAFTypes.Add("VDBank")
            .SupportedSAFTypes.Add("VDCash")
            .SupportedSAFTypes.Add("VDVoucher")
            .SupportedSAFTypes.Add("CDAmortizing")
            .SupportedSAFTypes.Add("CDConsumption")
            .SupportedSAFTypes.Add("CDMovement")
            .SupportedSAFTypes.Add("CDRebuilding")
            .SupportedSAFTypes.Add("CDReceipts")
            .SupportedSAFTypes.Add("BPDaybook")
            .SupportedSAFTypes.Add("DPSRPrediction")
            .SupportedSAFTypes.Add("DDOrder")
            .SupportedSAFTypes.Add("BBooking")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("WRPersonTimeSheet")
            .SupportedSAFTypes.Add("WPTaxReturn")
            .SupportedSAFTypes.Add("WPTaxReturnL6T4")
            .SupportedSAFTypes.Add("WPTaxReturnL6T5")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6")
            .SupportedSAFTypes.Add("WPTaxReturnL7T1")
            .SupportedSAFTypes.Add("WPTaxReturnL7T2")
            .SupportedSAFTypes.Add("WPTaxReturnL7T3")
            .SupportedSAFTypes.Add("WPTaxReturnL7T4")
            .SupportedSAFTypes.Add("WPTaxReturnL8T1")
            .SupportedSAFTypes.Add("WPTaxReturnExtras")
            .SupportedSAFTypes.Add("WPTaxReturnExtras2")
            .SupportedSAFTypes.Add("WPPersonalAccount")
            .SupportedSAFTypes.Add("WPPayOut")
            .SupportedSAFTypes.Add("WPStatement")
            .SupportedSAFTypes.Add("WQReport")
            .SupportedSAFTypes.Add("WPReport")
            .SupportedSAFTypes.Add("GRArticlePriceCat")
            .SupportedSAFTypes.Add("DRIntrTermDelivery")
            .SupportedSAFTypes.Add("DRIntrCustomsProc")
            .SupportedSAFTypes.Add("DRIntrTransport")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("BQClosingRelation")
            .SupportedSAFTypes.Add("SAFLog")
            .SupportedSAFTypes.Add("BQList")
            .SupportedSAFTypes.Add("BQStatement")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WDAccount")
            .SupportedSAFTypes.Add("WDHoldback")
            .SupportedSAFTypes.Add("WDPayOut")
            .SupportedSAFTypes.Add("WQStatement")
            .SupportedSAFTypes.Add("WPTaxReturn1")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6_1")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6_2")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WPTaxReturnL7T2A")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("WQList")
            .SupportedSAFTypes.Add("BRPeriod")
            .SupportedSAFTypes.Add("BRPeriodBeginning")
            .SupportedSAFTypes.Add("BQBudget")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("DRPackage")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DOPosition")
            .SupportedSAFTypes.Add("GRObjectCatRecord")
            .SupportedSAFTypes.Add("GRObjectCat")
            .SupportedSAFTypes.Add("GDContract")
            .SupportedSAFTypes.Add("GDContractRecord")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("ERPersonDocument")
            .SupportedSAFTypes.Add("WRPersonEducation")
            .SupportedSAFTypes.Add("ERPerson")
            .SupportedSAFTypes.Add("ERPersonSanction")
            .SupportedSAFTypes.Add("ERPersonLanguage")
            .SupportedSAFTypes.Add("ERPersonVacation")
            .SupportedSAFTypes.Add("ERPersonVBalance")
            .SupportedSAFTypes.Add("ERPersonActivity")
            .SupportedSAFTypes.Add("ERPersonTraining")
            .SupportedSAFTypes.Add("WRPersonWork")
            .SupportedSAFTypes.Add("ERPersonDisability")
            .SupportedSAFTypes.Add("WRPersonDependent")
            .SupportedSAFTypes.Add("EPPerson")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("WRPersonDisability")
            .SupportedSAFTypes.Add("WRPersonVacation")
            .SupportedSAFTypes.Add("WRPersonVBalance")
            .SupportedSAFTypes.Add("WRPersonHoldback")
            .SupportedSAFTypes.Add("WDocumentRow")
            .SupportedSAFTypes.Add("WRPersonAuto")
            .SupportedSAFTypes.Add("WRPersonAccount")
            .SupportedSAFTypes.Add("GRCPriceList")
            .SupportedSAFTypes.Add("MRRoute")
            .SupportedSAFTypes.Add("MRBOM")
            .SupportedSAFTypes.Add("MRWorkCentre")
            .SupportedSAFTypes.Add("MRCapacity")
            .SupportedSAFTypes.Add("MOOrder")
            .SupportedSAFTypes.Add("MOOperation")
            .SupportedSAFTypes.Add("MPReport")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            .SupportedSAFTypes.Add("EREmplType")
            .SupportedSAFTypes.Add("EREmplPlace")
            .SupportedSAFTypes.Add("EREmplFreeze")
            ' Keys exist only for the three languages added below, so indexing with any other
            ' value, such as Auto, raises KeyNotFoundException. Dictionary.Add throws
            ' ArgumentException if the same language is added twice, so each language may appear
            ' once.
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safEnglishLang, "SAF Excel data export (XLSX)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safEstonianLang, "SAF Excel andmete eksport (XLSX)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safRussianLang, "SAF Excel data export (XLSX)")
        End With
        ' The descriptor is added only after the With block has filled every field, so the set
        ' never holds a half-built entry. The variable is then free to point at the next
        ' descriptor.
        pti.Add(tmpPluginInfo)

        ' Second descriptor, for TextExport. Its SupportedSAFTypes list repeats the Excel list
        ' name for name, so a type added to or removed from only one list changes support for only
        ' that plug-in.
        tmpPluginInfo = New SAFPluginNET.PluginTypeInfoNET
        With tmpPluginInfo
            ' As with the Excel entry, the text after the dot, TextExport, is the label
            ' CreatePlugin matches.
            .ClassName = "SAFExcelNET.TextExport"
            .ClassToReplace = "SAFExcel.TextExport"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.safIEType_ForSAFExport
            ' This descriptor gets its own set again. If it shared the Excel set, a later Add on
            ' either descriptor would show up in both.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("CPMovement")
            .SupportedSAFTypes.Add("CPReport")
            .SupportedSAFTypes.Add("CRCapitalAssets")
            .SupportedSAFTypes.Add("CRCapitalAssetsCat")
            .SupportedSAFTypes.Add("BPBudget")
            .SupportedSAFTypes.Add("BPGLedger")
            .SupportedSAFTypes.Add("BPBalance")
            .SupportedSAFTypes.Add("BPBooking")
            .SupportedSAFTypes.Add("BPFlow")
            .SupportedSAFTypes.Add("BPStatement")
            .SupportedSAFTypes.Add("DPAMovement")
            .SupportedSAFTypes.Add("DPInventoryB")
            .SupportedSAFTypes.Add("SPShipment")
            .SupportedSAFTypes.Add("VPBalanceVoucher")
            .SupportedSAFTypes.Add("VPInvoicesMadeOut")
            .SupportedSAFTypes.Add("VPPassbook")
            .SupportedSAFTypes.Add("VPSettlements")
            .SupportedSAFTypes.Add("VPBalanceDebt")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompanyPriceCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRBankAccount")
            .SupportedSAFTypes.Add("GRBarCode")
            .SupportedSAFTypes.Add("GRComment")
            .SupportedSAFTypes.Add("GRCommentType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRFilter")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GRReport")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRTermDelivery")
            .SupportedSAFTypes.Add("GRTermPayment")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("VRCashDesk")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("BDBookingO")
            .SupportedSAFTypes.Add("GDocument")
            .SupportedSAFTypes.Add("DDCOSTINVD")
            .SupportedSAFTypes.Add("DDMOVEMENT")
            .SupportedSAFTypes.Add("DDProduction")
            .SupportedSAFTypes.Add("PDINVOICE")
            .SupportedSAFTypes.Add("PDORDER")
            .SupportedSAFTypes.Add("PDRECEIPTD")
            .SupportedSAFTypes.Add("SDCONSIGNMD")
            .SupportedSAFTypes.Add("SDExpenseD")
            .SupportedSAFTypes.Add("SDINVOICE")
            .SupportedSAFTypes.Add("SDORDER")
            .SupportedSAFTypes.Add("VDBalanceDoc")
            .SupportedSAFTypes.Add("VDBank")
            .SupportedSAFTypes.Add("VDCash")
            .SupportedSAFTypes.Add("VDVoucher")
            .SupportedSAFTypes.Add("CDAmortizing")
            .SupportedSAFTypes.Add("CDConsumption")
            .SupportedSAFTypes.Add("CDMovement")
            .SupportedSAFTypes.Add("CDRebuilding")
            .SupportedSAFTypes.Add("CDReceipts")
            .SupportedSAFTypes.Add("BPDaybook")
            .SupportedSAFTypes.Add("DPSRPrediction")
            .SupportedSAFTypes.Add("DDOrder")
            .SupportedSAFTypes.Add("BBooking")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("WRPersonTimeSheet")
            .SupportedSAFTypes.Add("WPTaxReturn")
            .SupportedSAFTypes.Add("WPTaxReturnL6T4")
            .SupportedSAFTypes.Add("WPTaxReturnL6T5")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6")
            .SupportedSAFTypes.Add("WPTaxReturnL7T1")
            .SupportedSAFTypes.Add("WPTaxReturnL7T2")
            .SupportedSAFTypes.Add("WPTaxReturnL7T3")
            .SupportedSAFTypes.Add("WPTaxReturnL7T4")
            .SupportedSAFTypes.Add("WPTaxReturnL8T1")
            .SupportedSAFTypes.Add("WPTaxReturnExtras")
            .SupportedSAFTypes.Add("WPTaxReturnExtras2")
            .SupportedSAFTypes.Add("WPPersonalAccount")
            .SupportedSAFTypes.Add("WPPayOut")
            .SupportedSAFTypes.Add("WPStatement")
            .SupportedSAFTypes.Add("WQReport")
            .SupportedSAFTypes.Add("WPReport")
            .SupportedSAFTypes.Add("GRArticlePriceCat")
            .SupportedSAFTypes.Add("DRIntrTermDelivery")
            .SupportedSAFTypes.Add("DRIntrCustomsProc")
            .SupportedSAFTypes.Add("DRIntrTransport")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("BQClosingRelation")
            .SupportedSAFTypes.Add("SAFLog")
            .SupportedSAFTypes.Add("BQList")
            .SupportedSAFTypes.Add("BQStatement")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WDAccount")
            .SupportedSAFTypes.Add("WDHoldback")
            .SupportedSAFTypes.Add("WDPayOut")
            .SupportedSAFTypes.Add("WQStatement")
            .SupportedSAFTypes.Add("WPTaxReturn1")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6_1")
            .SupportedSAFTypes.Add("WPTaxReturnL6T6_2")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WPTaxReturnL7T2A")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("WQList")
            .SupportedSAFTypes.Add("BRPeriod")
            .SupportedSAFTypes.Add("BRPeriodBeginning")
            .SupportedSAFTypes.Add("BQBudget")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("DRPackage")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DOPosition")
            .SupportedSAFTypes.Add("GRObjectCatRecord")
            .SupportedSAFTypes.Add("GRObjectCat")
            .SupportedSAFTypes.Add("GDContract")
            .SupportedSAFTypes.Add("GDContractRecord")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("ERPersonDocument")
            .SupportedSAFTypes.Add("WRPersonEducation")
            .SupportedSAFTypes.Add("ERPerson")
            .SupportedSAFTypes.Add("ERPersonSanction")
            .SupportedSAFTypes.Add("ERPersonLanguage")
            .SupportedSAFTypes.Add("ERPersonVacation")
            .SupportedSAFTypes.Add("ERPersonVBalance")
            .SupportedSAFTypes.Add("ERPersonActivity")
            .SupportedSAFTypes.Add("ERPersonTraining")
            .SupportedSAFTypes.Add("WRPersonWork")
            .SupportedSAFTypes.Add("ERPersonDisability")
            .SupportedSAFTypes.Add("WRPersonDependent")
            .SupportedSAFTypes.Add("EPPerson")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("WRPersonDisability")
            .SupportedSAFTypes.Add("WRPersonVacation")
            .SupportedSAFTypes.Add("WRPersonVBalance")
            .SupportedSAFTypes.Add("WRPersonHoldback")
            .SupportedSAFTypes.Add("WDocumentRow")
            .SupportedSAFTypes.Add("WRPersonAuto")
            .SupportedSAFTypes.Add("WRPersonAccount")
            .SupportedSAFTypes.Add("GRCPriceList")
            .SupportedSAFTypes.Add("MRRoute")
            .SupportedSAFTypes.Add("MRBOM")
            .SupportedSAFTypes.Add("MRWorkCentre")
            .SupportedSAFTypes.Add("MRCapacity")
            .SupportedSAFTypes.Add("MOOrder")
            .SupportedSAFTypes.Add("MOOperation")
            .SupportedSAFTypes.Add("MPReport")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            .SupportedSAFTypes.Add("EREmplType")
            .SupportedSAFTypes.Add("EREmplPlace")
            .SupportedSAFTypes.Add("EREmplFreeze")
            ' A fresh dictionary with the same three language keys as the Excel descriptor. The
            ' wording names TXT and CSV instead of XLSX, so the host can tell the two exports
            ' apart by description.
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safEnglishLang, "SAF data export (TXT,CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safEstonianLang, "SAF andmete eksport (TXT,CSV)")
            .Description.Add(SAFTypeLibNET.SAFLanguageEnum.safRussianLang, "SAF data export (TXT,CSV)")
        End With
        pti.Add(tmpPluginInfo)
        ' Returns the set holding both descriptors. Code that enumerates it should look entries up
        ' by ClassName and not rely on which one comes first.
        Return pti
    End Function

End Class
