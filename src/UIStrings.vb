' Holds every user-facing text of the export wizard in English and Estonian and hands it out by
' enum ID in the language chosen by SAFLang. LoadSAFStrings fills a private table with one row per
' enum value and one column per language, so it must run before any SStr call. SStr reads the row,
' falls back to English when the chosen column is empty, and swaps each "%s" in the text for the
' caller's arguments in order. Under Option Compare Text, text comparisons made in this module
' ignore case.
Option Compare Text
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Module UIStrings


    ''' <summary>
    ''' IDs of all localized strings; the numeric value of each member is its row in strArray, so
    ''' the order of members sets the table layout.
    ''' </summary>
    Enum safStrings
        ''' <summary>
        ''' Lower sentinel with no text; SStr returns an empty string for it and for any value below
        ''' it.
        ''' </summary>
        str_First
        strExcelFileMask
        strNewExcelFileMask
        strTextFileMask
        strmboxAbort
        strmboxCancel
        strmboxHelp
        strmboxIgnore
        strmboxNo
        strmboxOK
        strmboxRetry
        strmboxYes
        strmboxReport
        strmboxDontDisplay
        strYes
        strNo
        msg_SelectionTooLarge
        msg_ExSuccess
        msg_ExError
        msg_Excel
        msg_Overflow
        msg_ColOverflow
        msg_InvalidFilter
        msg_InvalidTemplate
        msg_OverwriteFile
        msg_OverwriteTemplate
        msg_SAFTmplOverwrite
        msg_SAFTmplDelete
        msg_DoesntExist
        msg_DeleteQuestion
        msg_WrongTable
        msg_SAFTmplExported
        msg_SAFTmplSaved
        msg_SaveProblem
        msg_XLSXVersionProblem
        fmi_Caption
        fmi_lblImportInfo
        fmi_txImportInfo
        str_SQLError
        str_cmdOK
        str_cmdCancel
        str_cmdAdd
        str_cmdDel
        str_cmdExport
        str_cmdShowFilter
        str_cmdTemplates
        str_cmdSave
        str_cmdSetDefault
        str_cmdImport
        str_cmdDelete
        str_cmdEdit
        str_ShowExcelTable
        str_TextExport
        str_Caption
        str_TextCaption
        str_chkUseFilter
        str_chkHeaderRows
        str_chkCreateHeaderLine
        str_chkCreateHeaderLineContents
        str_Format
        str_Name
        str_Value
        str_Field
        str_EmptyTemplate
        str_Templates
        str_DefaultTemplate
        msg_addex
        msg_Export
        msg_sav
        msg_Dict
        msg_def
        msg_exist
        msg_crnew
        msg_XLSNotSupported
        str_AllFiles
        ''' <summary>
        ''' Upper sentinel that sizes the table in LoadSAFStrings and is excluded by SStr's range
        ''' check, so new IDs must be added above it.
        ''' </summary>
        str_Last
    End Enum

    ''' <summary>
    ''' Rows are safStrings values and columns 3 to 5 are language slots (3 English, 4 Estonian, 5 a
    ''' third language); columns 0 to 2 are allocated but never written here.
    ''' </summary>
    Private strArray(,) As String

    ''' <summary>
    ''' Rebuilds the whole table each time it is called, dropping any earlier contents; enum members
    ''' without a Map_Str line keep no text.
    ''' </summary>
    Sub LoadSAFStrings()
        ' ReDim makes rows 0 through str_Last and columns 0 through 5, so every enum value,
        ' sentinels included, has a row.
        ReDim strArray(safStrings.str_Last, 5)
        ' The "%s" marks in the file masks are filled by SStr arguments, so one argument value
        ' must be passed for each "%s" to fill all of them.
        Map_Str(safStrings.strExcelFileMask, "MS Excel 97-2003 (*%s.xls)|*%s.xls", "MS Excel 1997-2003 (*%s.xls)|*%s.xls")
        Map_Str(safStrings.strNewExcelFileMask, "MS Excel 2007 and newer  (*%s.xlsx)|*%s.xlsx", "MS Excel 2007 ja uuem (*%s.xlsx)|*%s.xlsx")
        Map_Str(safStrings.strTextFileMask, "Text file (*%s.txt;*%s.csv)|*%s.txt;*%s.csv", "Teksti fail (*%s.txt;*%s.csv)|*%s.txt;*%s.csv")
        Map_Str(safStrings.str_AllFiles, "All files (*.*)|*.*", "Kõik failid (*.*)|*.*")
        Map_Str(safStrings.strYes, "Yes", "Jah")
        Map_Str(safStrings.strNo, "No", "Ei")
        Map_Str(safStrings.str_Templates, "Templates", "Maketid")
        Map_Str(safStrings.str_SQLError, "Invalid SQL query", "Vigane päring")
        Map_Str(safStrings.str_cmdEdit, "Edit...", "Muuda...")


        Map_Str(safStrings.msg_SelectionTooLarge, "Cannot export. To many records are selected.", "Ei saa eksportida. Liiga palju kirjeid on valitud.")
        Map_Str(safStrings.msg_ExSuccess, "Data exported successfully", "Andmete eksport lõppes edukalt")
        Map_Str(safStrings.msg_ExError, "Export error - aborted. Excel file can be already opened.", "Viga ekspordil - katkestatud. Excel'i fail võib olla juba avatud.")
        Map_Str(safStrings.msg_Excel, "Cannot create EPPlus Excel object", "Ei saa tekitada EPPlus Excel objekti")
        Map_Str(safStrings.msg_Overflow, "Too many rows - cannot export more than 65535 records.", "Liiga palju ridu - ei saa eksportida rohkem kui 65535 kirjet.")
        Map_Str(safStrings.msg_ColOverflow, "Too many fields selected - cannot export more than 256 fields.", "Liiga palju välju valitud - ei saa eksportida rohkem kui 256 välja.")
        Map_Str(safStrings.msg_InvalidFilter, "Invalid filter.", "Vigane filter.")
        Map_Str(safStrings.msg_OverwriteFile, "File already exists. Overwrite?", "Selline fail on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.msg_OverwriteTemplate, "Template already exists. Overwrite?", "Selline makett on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.msg_SAFTmplOverwrite, "This template cannot be overwritten.", "Seda maketti ei saa üle kirjutada.")
        Map_Str(safStrings.msg_SAFTmplDelete, "This template cannot be deleted.", "Seda maketti ei saa kustutada.")
        Map_Str(safStrings.msg_DoesntExist, "This template doesn't exist.", "Niisugust maketti ei eksisteeri.")
        Map_Str(safStrings.msg_DeleteQuestion, "Delete template?", "Kas kustutada makett?")
        Map_Str(safStrings.msg_InvalidTemplate, "Error on importing template.", "Viga maketi impordil.")
        Map_Str(safStrings.msg_WrongTable, "Cannot import template - invalid datatype (%s).", "Viga maketi impordil - vale andmetüüp (%s).")
        Map_Str(safStrings.msg_SAFTmplExported, "Template exported", "Makett eksporditud")
        Map_Str(safStrings.msg_SAFTmplSaved, "Template saved", "Makett salvestatud")
        Map_Str(safStrings.str_cmdOK, "&OK", "&OK")
        Map_Str(safStrings.str_cmdCancel, "&Cancel", "Ka&tkesta")
        Map_Str(safStrings.str_cmdAdd, "&Add >>", "&Lisa >>")
        Map_Str(safStrings.str_cmdDel, "<< &Remove", "<< Ee&malda")
        Map_Str(safStrings.str_cmdExport, "&Export", "&Eksport")
        Map_Str(safStrings.str_cmdShowFilter, "&Show filter", "&Näita Filtrit")
        Map_Str(safStrings.str_cmdTemplates, "&Template...", "M&akett...")
        Map_Str(safStrings.str_cmdSave, "&Save", "&Salvesta")
        Map_Str(safStrings.str_cmdSetDefault, "Set de&fault", "&Vali vaikimisi")
        Map_Str(safStrings.str_cmdDelete, "&Delete", "&Kustuta")
        Map_Str(safStrings.str_cmdImport, "&Import", "&Import")
        Map_Str(safStrings.str_ShowExcelTable, "Show E&xcel table", "Ava E&xcel'i tabel")
        Map_Str(safStrings.str_TextExport, "Open text file", "Ava tekstifail")
        Map_Str(safStrings.str_Caption, " Excel export wizard", " Eksport Excelisse")
        Map_Str(safStrings.str_TextCaption, " Text Export Wizard", "Export tekstifaili")
        Map_Str(safStrings.str_chkUseFilter, "Use custom filter", "Kasuta filtrit")
        Map_Str(safStrings.str_chkHeaderRows, "Duplicate header fields", "Dubleerida päise väljad")
        Map_Str(safStrings.str_chkCreateHeaderLine, "Create header (names)", "Tekita päis (nimed)")
        Map_Str(safStrings.str_chkCreateHeaderLineContents, "Create header (values)", "Tekita päis (sisu)")
        Map_Str(safStrings.str_Format, "Format", "Formaat")
        Map_Str(safStrings.str_Name, "Name", "Nimi")
        Map_Str(safStrings.str_Value, "Value", "Sisu")
        Map_Str(safStrings.str_Field, "Field", "Väli")
        Map_Str(safStrings.str_EmptyTemplate, "Empty template", "Tühi makett")
        Map_Str(safStrings.str_DefaultTemplate, "* - Default template", "* - Vaikimisi makett")
        Map_Str(safStrings.msg_addex, "Adding new Excel Worksheet...", "Uue Excel Worksheet'i lisamine...")
        Map_Str(safStrings.msg_Export, "Exporting data... ", "Andmete eksportimine...")
        Map_Str(safStrings.msg_sav, "Saving data file...", "Andmete faili salvestamine...")
        Map_Str(safStrings.msg_Dict, "Creating database dictionary...", "Andmestruktuuri lugemine...")
        Map_Str(safStrings.msg_def, "Adding default entries...", "Vaikimisi väljade lisamine...")
        Map_Str(safStrings.msg_exist, "Getting information about existing fields...", "Info kogumine eksisteerivatest väljadest...")
        Map_Str(safStrings.msg_crnew, "Creating new excel Workbook...", "Uue Excel Workbook'i loomine...")
        Map_Str(safStrings.strmboxOK, "&OK", "&OK")
        Map_Str(safStrings.strmboxAbort, "&Abort", "K&atkesta")
        Map_Str(safStrings.strmboxCancel, "&Cancel", "Ka&tkesta")
        Map_Str(safStrings.strmboxIgnore, "&Ignore", "&Ignoreeri")
        Map_Str(safStrings.strmboxHelp, "&Help", "A&bi")
        Map_Str(safStrings.strmboxNo, "&No", "&Ei")
        Map_Str(safStrings.strmboxRetry, "&Retry", "P&roovi veel")
        Map_Str(safStrings.strmboxYes, "&Yes", "&Jah")
        Map_Str(safStrings.strmboxReport, "Re&port...", "Re&port...")
        Map_Str(safStrings.strmboxDontDisplay, "&Don't display this dialog", "Ära seda dialoogi enam &näita")

        Map_Str(safStrings.msg_SaveProblem, "Problem. Cannot save.", "Salvestamise viga.")
        Map_Str(safStrings.msg_XLSXVersionProblem, "With your version of Excel cannot modify or create xlsx files", "Teie Exceli versioon on liiga vana, et tekitada või muuta *.xlsx faile")
        Map_Str(safStrings.msg_XLSNotSupported, "XLS format not supported. Please save this file in XLSX format (Excel 2007 or newer).", "XLS formaat enam ei ole toetatud. Palun salvestage fail XLSX formaadis (Excel 2007 ja uuemad).")

    End Sub


    ''' <summary>
    ''' Returns the text for sID in the current language with each "%s" filled from Params, or an
    ''' empty string when sID lies outside the range between the two sentinels.
    ''' </summary>
    Function SStr(sID As safStrings, ParamArray Params() As Object) As String

        Dim s As String
        Dim i As Integer
        Dim c As Integer

        s = ""
        ' Strict comparisons keep both sentinel IDs out, so their rows are never read.
        If sID > safStrings.str_First And sID < safStrings.str_Last Then
            ' Only the values 3, 4 and 5 pick a column directly; any other SAFLang value leaves s
            ' empty and falls through to English on the next line.
            If SAFLang >= 3 And SAFLang <= 5 Then s = strArray(sID, SAFLang)
            ' English fallback for a language column left empty, which Map_Str prevents for mapped
            ' IDs by copying English into the Estonian and third-language columns.
            If Len(s) = 0 Then s = strArray(sID, 3)
            ' With no arguments the text is returned as stored, and any "%s" stays in it
            ' literally.
            If UBound(Params) >= 0 Then
                Dim sFullStr() As String
                ' Text comparison also matches "%S". For example, "Cannot import template -
                ' invalid datatype (%s)." splits into "Cannot import template - invalid datatype
                ' (" and ")."; with Params = {"X"} the loop below joins them as "...datatype
                ' (X).".
                sFullStr = Split(s, "%s", , CompareMethod.Text)
                s = ""
                c = UBound(Params)
                ' The loop runs to the larger upper bound. With the two "%s" marks of
                ' strExcelFileMask and only one argument, the second mark becomes empty. With more
                ' arguments than marks, the extra ones are appended at the end.
                If UBound(sFullStr) > c Then c = UBound(sFullStr)
                ' Each pass adds text piece i and then argument i, keeping pieces and arguments in
                ' order.
                For i = 0 To c
                    If i <= UBound(sFullStr) Then s = s & sFullStr(i)
                    If i <= UBound(Params) Then s = s & CStr(Params(i))
                Next
            End If
        Else
            s = ""
        End If

        SStr = s

    End Function

    ''' <summary>
    ''' Writes one table row: English into column 3, and the Estonian and third-language texts into
    ''' columns 4 and 5, each replaced by English when empty. No call here passes s_Rus, so column 5
    ''' always holds the English text.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, 3) = s_Eng
        ' Copying English into an empty translation keeps every mapped column filled, so a row
        ' never reads as blank in a language that lacks a translation.
        strArray(sID, 4) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, 5) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
