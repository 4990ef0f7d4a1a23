' Lets a user build an ordered list of field paths from a data object. A tree shows the object's
' fields, and link fields appear as folders that load their own fields the first time they are
' expanded. Chosen fields go into a three-column list (name, value, format) that the path array
' mList mirrors. Initialize resets flags and columns, so it comes before flag settings, and
' Create, which needs DataOB set, rebuilds the tree and empties the list. AddNodes rewrites the
' link bits of mFlags for each level it loads, and AddNode keys each node by its dotted path.
' Double-click, Enter or the add button pass that key to AddToList, and list rows can then be
' edited through a callback dialog, deleted, or moved up and down.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Drawing
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Windows.Forms

Partial Public Class ctlExcel
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Bit flags kept in mFlags. The three link values live in the bits covered by efpLinkMask, and
    ''' the rest are caller options that AddNodes preserves.
    ''' </summary>
    Public Enum enuFPickerFlags
        efpNone = 0
        ''' <summary>
        ''' Makes Create add a top-level "Empty" leaf before the fields, unless efpEmptyRoot is also
        ''' set.
        ''' </summary>
        efpEmptyNode = 2
        ''' <summary>
        ''' Makes Create add a root folder keyed ".root" under which all top-level fields are
        ''' placed; it wins over efpEmptyNode when both are set.
        ''' </summary>
        efpEmptyRoot = 4
        efpFolders = 8
        efpShowID = 16   'should ID field be returned
        efpLink11 = 4096
        efpLink1N = 8192
        efpLinkN1 = 16384
    End Enum
    ''' <summary>
    ''' 4096 + 8192 + 16384 = 28672 = &amp;H7000, so masking with it keeps exactly the three link
    ''' bits.
    ''' </summary>
    Private Const efpLinkMask As enuFPickerFlags = &H7000S
    Private mLevels As Integer
    Private mLevel As Integer
    Private mSAFType As String
    ''' <summary>
    ''' Object whose fields fill the tree; paths in node keys are resolved against it with Field
    ''' lookups.
    ''' </summary>
    Private mDataOB As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Taken from DataOB's connection; when Nothing, Translate returns its input unchanged.
    ''' </summary>
    Private mServer As SAFTypeLibNET.ISAFServer
    Private mFlags As enuFPickerFlags
    Private mCanceled As Boolean
    Private mEmptyText As String
    Private Const xRootKey As String = ".root"
    Public SAFLang As SAFLanguageEnum
    Private flag As Boolean
    Private mRObject As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Set once a field named after mRObject's type has been added, so that field appears only once
    ''' per Create.
    ''' </summary>
    Private RObjectAdded As Boolean
    ''' <summary>
    ''' Field paths in the same order as they were added to the list, filled up to mListIndex (-1
    ''' when empty).
    ''' </summary>
    Private mList() As String
    Private mListIndex As Integer
    Private fFilter  As frmFilter
    Private mFilter As String
    Private isRpt As Boolean

    ''' <summary>
    ''' Builds the image list whose keys "item", "cf", "of", "cfs" and "ofs" are the ones AddNode
    ''' assigns to leaves, folders and shared folders.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        XPDown.Image = New Icon(My.Resources.arrow_down, SystemInformation.SmallIconSize).ToBitmap()
        XPUp.Image = New Icon(My.Resources.arrow_up, SystemInformation.SmallIconSize).ToBitmap()
        Dim imgIcons As New ImageList()
        With imgIcons
            .ColorDepth = ColorDepth.Depth32Bit
            .ImageSize = SystemInformation.SmallIconSize
            .Images.Add("item", New Icon(My.Resources.window_small, .ImageSize))
            .Images.Add("cf", New Icon(My.Resources.folder, .ImageSize))
            .Images.Add("of", New Icon(My.Resources.folder_open, .ImageSize))
            .Images.Add("ofs", New Icon(My.Resources.folder_open_share, .ImageSize))
            .Images.Add("cfs", New Icon(My.Resources.folder_share, .ImageSize))
        End With
        treeStruc.ImageList = imgIcons
        XPDown.Top = XPUp.Bottom + 10
    End Sub

    ''' <summary>
    ''' Caption of the empty node or empty root that Create adds when the matching flag is set.
    ''' </summary>
    Public Property EmptyText() As String
        Get
            EmptyText = mEmptyText
        End Get
        Set(ByVal Value As String)
            mEmptyText = Value
        End Set
    End Property

    Public Property Levels() As Integer
        Get
            Levels = mLevels
        End Get
        Set(ByVal Value As Integer)
            mLevels = Value
        End Set
    End Property

    Public Property Flags() As enuFPickerFlags
        Get
            Flags = mFlags
        End Get
        Set(ByVal Value As enuFPickerFlags)
            mFlags = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and toggles only the efpFolders bit, leaving the other bits of mFlags as they are.
    ''' </summary>
    Public Property selectFolders() As Boolean
        Get
            selectFolders = ((mFlags And enuFPickerFlags.efpFolders) <> 0)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mFlags = (mFlags Or enuFPickerFlags.efpFolders)
            Else
                mFlags = (mFlags And (Not enuFPickerFlags.efpFolders))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Exposes the link bits of mFlags. AddNodes overwrites those bits from the object types each
    ''' time it loads a level, so a value set here lasts only until the next load.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public Property LinkAttributes() As LinkAttributeEnum
        Get
            ' For example, mFlags = 16 Or 16384 (16400) reads back as 16384.
            LinkAttributes = (mFlags And efpLinkMask)
        End Get
        Set(ByVal Value As LinkAttributeEnum)
            ' Clears the three link bits, then ORs Value in, keeping efpShowID, efpFolders and the
            ' empty-node bits.
            mFlags = (mFlags And Not efpLinkMask) Or Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public Property ReturnID() As Boolean
        Get
            ReturnID = ((mFlags And enuFPickerFlags.efpShowID) <> 0)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mFlags = (mFlags Or enuFPickerFlags.efpShowID)
            Else
                mFlags = (mFlags And (Not enuFPickerFlags.efpShowID))
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public ReadOnly Property Canceled() As Boolean
        Get
            Canceled = (mCanceled)
        End Get
    End Property

    ''' <summary>
    ''' Stores the object and derives mSAFType and mServer from it. Nothing clears both, which turns
    ''' off translation.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public WriteOnly Property DataOB() As SAFTypeLibNET.ISAFObject
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mDataOB = Value
            If Not mDataOB Is Nothing Then
                mSAFType = mDataOB.SAFType
                mServer = mDataOB.SAFConnect.Parent
            Else
                mSAFType = ""
                mServer = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Optional related object. When set, it changes which link kinds AddNodes allows at deeper
    ''' levels, and a field named after its type is added once.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public Property RObject() As SAFTypeLibNET.ISAFObject
        Get
            Return (mRObject)
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Default member, so ctl(i) returns the dotted field path stored in row i's Tag.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Default Public ReadOnly Property [ListItemTag]  (ByVal index As Integer) As String
        Get
            [ListItemTag]  = CStr(lvwList.Items(index).Tag)
        End Get
    End Property

    Public Property Filter() As String
        Get
            Filter = mFilter
        End Get
        Set(ByVal Value As String)
            mFilter = Value
        End Set
    End Property

    Public Property IsReport() As Boolean
        Get
            IsReport = isRpt
        End Get
        Set(ByVal Value As Boolean)
            isRpt = Value
        End Set
    End Property

    ''' <summary>
    ''' Number of rows in the list view; this count can differ from mListIndex + 1 after a failed
    ''' add.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
       Public ReadOnly Property Count() As Integer
        Get
            Count = lvwList.Items.Count
        End Get
    End Property


    ''' <summary>
    ''' Rebuilds the tree from DataOB and empties the list. Returns True on success; an error jumps
    ''' to CreateError, so the function returns False.
    ''' </summary>
    Public Function Create() As Boolean
        On Error GoTo CreateError
        RObjectAdded = False
        ReDim mList(100)
        With treeStruc.Nodes
            .Clear()
            ' With Option Strict Off, the non-zero result of the And counts as True.
            If (mFlags And (enuFPickerFlags.efpEmptyNode Or enuFPickerFlags.efpEmptyRoot)) Then
                If (mFlags And enuFPickerFlags.efpEmptyRoot) Then
                    ' The ".root" key is what AddNode and AddNodes test to hang top-level fields
                    ' under this node.
                    With .Add(xRootKey, mEmptyText, "of")
                        .Tag = "EmptyRoot"
                    End With
                Else
                    With .Add("", mEmptyText, "item")
                        .Tag = "Empty"
                    End With
                End If
            End If
        End With
        Call ClearList()
        mLevel = 0
        ' Loads the first level under the empty root when there is one, otherwise at the top of
        ' the tree.
        Call AddNodes(If((mFlags And enuFPickerFlags.efpEmptyRoot) <> 0, xRootKey, ""))
        ' Selects the first node, which is the empty node or root when present and otherwise the
        ' first sorted field.
        treeStruc.SelectedNode = treeStruc.Nodes(0)
        Create = True
        Exit Function

CreateError:

    End Function

    ''' <summary>
    ''' Adds one level of fields under the node keyed ParentKey. It resolves the object at that
    ''' path, picks the allowed link kinds for that depth, sorts the fields by description, then
    ''' creates leaves for plain fields and collapsed folders for links. Any error shows the message
    ''' box, and the rest of the level is not added.
    ''' </summary>
    Private Sub AddNodes(Optional ByVal ParentKey As String = "", Optional ByVal Expanded As Boolean = True)
        On Error GoTo ErrorAdd
        Dim fields As SAFTypeLibNET.ISAFFields
        Dim f As SAFTypeLibNET.ISAFField
        Dim tmpKey, tmpDesc, KeyField As String
        Dim tmpOB As SAFTypeLibNET.ISAFObject
        Dim LocalOB As SAFTypeLibNET.ISAFObject
        Dim ObName As String
        Dim depth As Integer
        Dim tmpNode As TreeNode
        Dim SortedKeys As SortedList(Of String, String)
        ' mFlags is replaced here and in the branches below; the caller's other flags (efpShowID,
        ' efpFolders and the empty-node flags) are kept aside and put back after them.
        Dim callerFlags As enuFPickerFlags = mFlags And Not efpLinkMask
        ' Starting link bits from the picker's own type. They survive only where none of the depth
        ' branches below assigns mFlags.
        If mSAFType = "WRPERSON" Or mSAFType = "ERPerson" Or mSAFType = "GRARTCOMPLETION" Then
            mFlags = enuFPickerFlags.efpLinkN1 Or enuFPickerFlags.efpLink11
        Else
            mFlags = enuFPickerFlags.efpLinkN1
        End If
        ' Option Compare Text makes ".Root" also match the ".root" key of the empty root, so that
        ' key loads DataOB's own fields at depth 0.
        If ParentKey = "" Or ParentKey = ".Root" Then
            tmpOB = mDataOB
            depth = 0
        Else
            ' Depth is the count of path segments, so "Customer" gives 1 and "Customer.Address"
            ' gives 2.
            depth = UBound(Split(ParentKey, ".")) + 1
            If depth > 1 Then
                ObName = ParentKey
                LocalOB = mDataOB
                ' Walks the path one segment at a time. Translate with mode 1 gives the first
                ' segment and mode 2 the rest, so "A.B.C" steps to field A, then keeps "B.C" for
                ' the next pass.
                Do While InStr(ObName, ".") > 0
                    LocalOB = LocalOB.Field(Translate(ObName, SAFLang, SAFLanguageEnum.laCurrent, 1))
                    ObName = Translate(ObName, SAFLang, SAFLanguageEnum.laCurrent, 2)
                Loop
                tmpOB = LocalOB.Field(ObName)
                LocalOB = Nothing
            Else
                tmpOB = mDataOB.Field(Translate(ParentKey, SAFLang))
            End If
        End If
        fields = tmpOB.fields
        SortedKeys = New SortedList(Of String, String)
        ' With a related object, or when isDPAMOVEMENT is true, links below the top level follow
        ' depth and type rules; otherwise only the depth-3 cut-off and the type list apply.
        If _
          depth > 0 _
          And (isDPAMOVEMENT Or Not mRObject Is Nothing) _
          Then
            ' For example, at depth 3 with a related object of another type, mFlags becomes
            ' efpNone, so no link folders appear at that level.
            If (isDPAMOVEMENT AndAlso depth < 4) Then
                mFlags = enuFPickerFlags.efpLinkN1
            ElseIf (tmpOB.SAFType <> mRObject.SAFType AndAlso depth >= 3) Then
                mFlags = enuFPickerFlags.efpNone
            ElseIf (depth < 3) Then
                If (tmpOB.SAFType = "WRPerson") Or _
                   (tmpOB.SAFType = "ERPerson") Or _
                   (tmpOB.SAFType = "GRARTCOMPLETION") Then
                    mFlags = enuFPickerFlags.efpLinkN1 Or enuFPickerFlags.efpLink11

                ElseIf ((mDataOB.SAFType <> tmpOB.SAFType) And _
                        ((tmpOB.SAFType = "MOCompletion") Or _
                         (tmpOB.SAFType = "MOOperation"))) Then
                    mFlags = enuFPickerFlags.efpLinkN1 Or enuFPickerFlags.efpLink1N
                Else
                    mFlags = enuFPickerFlags.efpLinkN1
                End If

            End If
        Else
            If (depth >= 3) Then
                mFlags = enuFPickerFlags.efpNone
            Else

                If (tmpOB.SAFType = "WRPERSON" Or _
                    tmpOB.SAFType = "ERPerson" Or _
                    tmpOB.SAFType = "GRARTCOMPLETION") Then
                    mFlags = enuFPickerFlags.efpLinkN1 Or enuFPickerFlags.efpLink11
                ElseIf (mDataOB.SAFType <> tmpOB.SAFType) _
                       And ((tmpOB.SAFType = "MOCompletion") Or _
                            (tmpOB.SAFType = "MOOperation")) Then
                    mFlags = enuFPickerFlags.efpLinkN1 Or enuFPickerFlags.efpLink1N
                Else
                    mFlags = enuFPickerFlags.efpLinkN1
                End If
            End If
        End If
        ' Puts back the caller's non-link options removed at the start of the method.
        mFlags = mFlags Or callerFlags
        For Each f In fields
            KeyField = f.Name
            tmpDesc = Translate(KeyField, , SAFLang)
            ' Option Compare Text also matches "U_". For example, "u_cost" becomes "U_C" + "ost" =
            ' "U_Cost".
            If Strings.Left(tmpDesc, 2) = "u_" Then
                tmpDesc = UCase(Strings.Left(tmpDesc, 3)) + Mid(tmpDesc, 4)
            End If
            ' Plain fields that can be added, plus ID when efpShowID is set and TS, are keyed with
            ' a leading space. The space keeps them apart from link folders of the same
            ' description and is stripped again in the second loop.
            If ((f.ftype <> ftMemo) _
                      And (CBool(f.Attributes(ISAFFieldAttributeEnum.faAddable)) Or (KeyField = "ID" _
                                                       And (mFlags And enuFPickerFlags.efpShowID) <> 0) _
                      Or (KeyField = "TS"))) Then
                tmpDesc = " " + tmpDesc
                ' SortedList.Add throws on a duplicate key, so two fields with the same
                ' description stop the level at the error handler.
                SortedKeys.Add(tmpDesc, KeyField)
            ElseIf ((f.ftype = ftMemo) And _
                    ((f.LinkAttributes And mFlags And efpLinkMask) <> 0) And _
                    Not CBool(f.Attributes(ISAFFieldAttributeEnum.faHidden)) And Not CBool(f.Attributes(ISAFFieldAttributeEnum.faSystem))) Then

                ' Link fields of these types are left out. The statement row is kept only when the
                ' picker's own type is BPBUDGETROW.
                If KeyField <> "SAFUSER" _
                                      And KeyField <> "BQSTATEMENT" _
                                      And KeyField <> "BQSTATEMENTROW" _
                                      And KeyField <> "BPBUDGET" _
                                      And KeyField <> "BQBUDGETROW" _
                                      And KeyField <> "WQSTATEMENT" _
                                      And KeyField <> "WQSTATEMENTROW" Then
                    SortedKeys.Add(tmpDesc, KeyField)
                ElseIf KeyField = "BQSTATEMENTROW" And mSAFType = "BPBUDGETROW" Then
                    SortedKeys.Add(tmpDesc, KeyField)
                End If
            ElseIf Not mRObject Is Nothing Then
                ' Any other field is added only if it is named after the related object's type,
                ' and only the first time in this Create.
                If (KeyField = mRObject.SAFType And Not RObjectAdded) Then
                    SortedKeys.Add(tmpDesc, KeyField)
                    RObjectAdded = True
                End If
            End If
        Next
        ' Keys come out in sorted order, so tree nodes are added alphabetically by description.
        For Each tmpKey In SortedKeys.Keys
            If Strings.Left(tmpKey, 1) = " " Then
                tmpDesc = Mid(tmpKey, 2)
            Else
                tmpDesc = tmpKey
            End If
            KeyField = SortedKeys(tmpKey)
            f = fields.Item(KeyField)
            With f
                If .ftype <> ftMemo Then

                    Call AddNode(tmpDesc, KeyField, 0, ParentKey)

                ElseIf ((.ftype = ftMemo) _
                        And ((.LinkAttributes And mFlags And efpLinkMask) <> 0) _
                        And Not CBool(.Attributes(ISAFFieldAttributeEnum.faHidden)) And Not CBool(.Attributes(ISAFFieldAttributeEnum.faSystem))) Then
                    ' The "(empty)" child tagged "NoField" gives the folder an expand glyph.
                    ' treeStruc_AfterExpand clears it and loads the real fields.
                    tmpNode = AddNode(tmpDesc, KeyField, .LinkAttributes, ParentKey)
                    AddNode("(empty)", KeyField, .LinkAttributes, tmpNode.Name).Tag = "NoField"
                ElseIf Not RObject Is Nothing Then
                    If (.Name = RObject.SAFType) Then
                        tmpNode = AddNode(tmpDesc, KeyField, .LinkAttributes, ParentKey)
                        AddNode("(empty)", KeyField, .LinkAttributes, tmpNode.Name).Tag = "NoField"
                    End If
                End If
            End With
        Next
        SortedKeys = Nothing
        tmpOB = Nothing
        fields = Nothing
        ' Opens the parent just filled. Its tag is already "Folder", so the expand event does not
        ' call AddNodes again.
        If Expanded Then
            If ParentKey <> "" Then
                Dim rNodes() As TreeNode = treeStruc.Nodes.Find(ParentKey, True)
                If Not rNodes Is Nothing Then rNodes(0).Expand()
            End If
        End If

        Exit Sub
ErrorAdd:
        MsgBox(Err.Description)
    End Sub

    ''' <summary>
    ''' Creates one node and returns it. Its key is the dotted path, and its image and tag depend on
    ''' the link kind: "FolderNotExp" for folders not yet loaded, "Field" for leaves.
    ''' </summary>
    Private Function AddNode(ByVal Item As String, ByVal KeyValue As String, _
                      Optional ByVal linkAttr As Integer = 0, Optional ByVal ParentKey As String = "") As TreeNode
        Dim k As String
        Dim ImgKey As String
        Dim SelectedImg As String
        Dim tagVal As String
        ' Only a single link bit matches a Case. Two bits together, such as 4096 Or 16384 = 20480,
        ' fall to Case Else and make a plain item.
        Select Case linkAttr And efpLinkMask
            Case enuFPickerFlags.efpLink11, enuFPickerFlags.efpLinkN1
                ImgKey = "cf"
                SelectedImg = "of"
                tagVal = "FolderNotExp"
            Case enuFPickerFlags.efpLink1N
                ImgKey = "cfs"
                SelectedImg = "ofs"
                tagVal = "FolderNotExp"
            Case Else
                ImgKey = "item"
                SelectedImg = "item"
                tagVal = "Field"
        End Select
        If (ParentKey = "") Then
            ' Top-level nodes and nodes under the empty root are both keyed by the bare field
            ' name, so a path never includes ".root".
            AddNode = treeStruc.Nodes.Add(KeyValue, Item, ImgKey)
        ElseIf (ParentKey = xRootKey) Then
            AddNode = treeStruc.Nodes.Find(ParentKey, True)(0).Nodes.Add(KeyValue, Item, ImgKey)
        Else
            ' Deeper nodes get parent key + "." + field, so field "Name" under "Customer" is keyed
            ' "Customer.Name".
            If (Item = "") Then
                k = ""
            Else
                k = ParentKey & "." & KeyValue
            End If
            AddNode = treeStruc.Nodes.Find(ParentKey, True)(0).Nodes.Add(k, Item, ImgKey)
        End If
        With AddNode
            .SelectedImageKey = SelectedImg
            .Tag = tagVal
        End With
    End Function

    ''' <summary>
    ''' Translates text through the server. ReturnString 1 returns the translated part before the
    ''' first dot, 2 the translated part after it, and 0 translates each dotted segment separately.
    ''' </summary>
    Public Function Translate(ByVal Text As String, Optional ByVal FromLang As SAFLanguageEnum = SAFLanguageEnum.laCurrent, Optional ByVal ToLang As SAFLanguageEnum = SAFLanguageEnum.laCurrent, Optional ByVal ReturnString As Integer = 0) As String
        On Error GoTo TranslateErr
        Dim mode As Integer
        Translate = Text

        ' Empty text, or no server, returns the input unchanged.
        If Text = "" Then Exit Function
        If mServer Is Nothing Then Exit Function
        mode = InStr(Text, ".")
        If mode > 0 Then
            If ReturnString = 1 Then
                ' A failed server call is ignored here; the checks below then fall back to the
                ' untranslated segment.
                On Error Resume Next
                Translate = mServer.Translate(Strings.Left(Text, mode - 1), FromLang, ToLang)
                If IsDBNull(Translate) Or IsNothing(Translate) Then Translate = Strings.Left(Text, mode - 1)
                If Translate = "" Or Translate = "?" Then Translate = Strings.Left(Text, mode - 1)
                On Error GoTo TranslateErr
            ElseIf ReturnString = 2 Then
                On Error Resume Next
                Translate = mServer.Translate(Strings.Right(Text, Len(Text) - mode), FromLang, ToLang)
                If IsDBNull(Translate) Or IsNothing(Translate) Then Translate = Strings.Right(Text, Len(Text) - mode)
                If Translate = "" Or Translate = "?" Then Translate = Strings.Right(Text, Len(Text) - mode)
                On Error GoTo TranslateErr
            Else
                ' The right side recurses, so "A.B.C" becomes T(A) & "." & T("B.C"), and then
                ' T(A).T(B).T(C).
                Translate = Translate(Strings.Left(Text, mode - 1), FromLang, ToLang, 0) & "." & _
                            Translate(Strings.Right(Text, Len(Text) - mode), FromLang, ToLang, 0)
            End If
        Else
            ' Text without a dot is translated whole, whatever ReturnString is. A Nothing, DBNull,
            ' empty or "?" result keeps the original text.
            On Error Resume Next
            Translate = mServer.Translate(Text, FromLang, ToLang)
            If IsDBNull(Translate) Or IsNothing(Translate) Then Translate = Text
            If Translate = "" Or Translate = "?" Then Translate = Text
            On Error GoTo TranslateErr
        End If
        Exit Function
TranslateErr:
    End Function


    ''' <summary>
    ''' Opens the callback dialog for one row with its path (read-only), name, value and format, and
    ''' copies the edited name, value and format back when the dialog returns True.
    ''' </summary>
    Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click
        Dim pParams As SAFParamsTypeLib.ISAFParams
        Dim bRet As Boolean
        Dim I As Integer
        On Error Resume Next
        pParams = mServer.newISAFParams
        If lvwList.SelectedIndices.Count > 0 Then
            I = lvwList.SelectedIndices(0)
        End If
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Field)) = CStr(lvwList.Items(I).Tag)
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Field), "ReadOnly") = True
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Name)) = lvwList.Items(I).Text
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Name), "mustexist") = True
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Value)) = lvwList.Items(I).SubItems(1).Text
        SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Format)) = lvwList.Items(I).SubItems(2).Text

        bRet = mCallback.InputBox(1, pParams, SAFMsgBoxStyle.bsOK, "")
        If bRet Then
            With lvwList.Items(I)
                .Text = CStr(SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Name)))
            End With
            With lvwList.Items(I).SubItems(1)
                .Text = CStr(SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Value)))
            End With
            With lvwList.Items(I).SubItems(2)
                .Text = CStr(SAFServFunctions.ParamsValue(pParams, UIStrings.SStr(UIStrings.safStrings.str_Format)))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected row, shifts the later entries of mList down by one, and selects a
    ''' neighbouring row.
    ''' </summary>
    Private Sub cmdKustuta_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdKustuta.Click
        On Error GoTo DelErr
        Dim Index, I As Integer
        With lvwList
            If .SelectedItems.Count = 0 Then Exit Sub
            Index = .SelectedIndices.Item(0)
            ' For example, with four rows and row 1 deleted, entries 2 and 3 move to 1 and 2, and
            ' mListIndex drops from 3 to 2.
            If Index < mListIndex Then
                For I = Index To mListIndex - 1
                    mList(I) = mList(I + 1)
                Next
            End If
            mListIndex = mListIndex - 1
            .Items.RemoveAt(Index)
            ' Selects the row that moved into the deleted slot. When the last row was deleted, the
            ' one before it is selected instead; when the list is now empty, nothing is selected.
            If Index < .Items.Count And .Items.Count <> 0 Then
                .Items(Index).Selected = True
            Else
                Index = Index - 1
                If Index > 0 Then
                    .Items(Index).Selected = True
                ElseIf Index < 0 Then
                Else
                    .Items(0).Selected = True
                End If
            End If
        End With
DelErr:
    End Sub

    ''' <summary>
    ''' Adds the selected tree field through the double-click handler, then moves the selection to
    ''' the next sibling when that sibling is also a field, so repeated clicks add consecutive
    ''' fields.
    ''' </summary>
    Private Sub cmdLisa_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLisa.Click
        Dim rel As Boolean = False
        Call treeStruc_DblClick(treeStruc, Nothing)
        With treeStruc
            If LCase(CStr(.SelectedNode.Tag)) = "field" Then
                If .SelectedNode.NextNode IsNot Nothing Then
                    If LCase(CStr(.SelectedNode.NextNode.Tag)) = "field" Then
                        .SelectedNode = .SelectedNode.NextNode
                        .Focus()
                    Else
                        .Focus()
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Shows the selected row's value as the tooltip; with no selection the error is ignored.
    ''' </summary>
    Private Sub lvwList_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lvwList.Click
        On Error Resume Next
        ToolTip1.SetToolTip(lvwList, lvwList.SelectedItems(0).SubItems(1).Text)
    End Sub

    ''' <summary>
    ''' Double-clicking a row opens the same edit dialog as the edit button.
    ''' </summary>
    Private Sub lvwList_DblClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lvwList.MouseDoubleClick
        Call cmdEdit_Click(cmdEdit, New EventArgs)
    End Sub
    ''' <summary>
    ''' Set only while the up and down buttons run, so the list takes focus back after the move.
    ''' </summary>
    Private bFromCommandClick As Boolean
    ''' <summary>
    ''' Delete removes the selected row. Ctrl+Up or Ctrl+Down swaps it with its neighbour, with no
    ''' move past either end.
    ''' </summary>
    Private Sub lvwList_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles lvwList.KeyDown
        Dim cur, down As Integer
        Dim ListItem As ListViewItem
        cur = -1
        down = -1
        On Error Resume Next
        If lvwList.SelectedItems.Count = 0 Then Exit Sub
        If eventArgs.KeyCode = System.Windows.Forms.Keys.Delete Then
            Call cmdKustuta_Click(cmdKustuta, New EventArgs)
            Exit Sub
        End If
        If eventArgs.Control Then
            cur = lvwList.SelectedIndices(0)
            If eventArgs.KeyCode = System.Windows.Forms.Keys.Up And cur >= 1 Then
                down = cur - 1
            ElseIf eventArgs.KeyCode = System.Windows.Forms.Keys.Down And cur < (lvwList.Items.Count - 1) Then
                down = cur + 1
            End If
        End If
        ' Swaps clones of the two rows. For example, Ctrl+Up on row 2 puts row 1's clone at 2 and
        ' row 2's clone at 1, then selects the clone now at 1 so the selection follows the moved
        ' row.
        If lvwList.Items.Count > 1 And down >= 0 Then
            Dim tmpItem As ListViewItem
            tmpItem = lvwList.Items(cur).Clone
            ListItem = lvwList.Items(down).Clone
            lvwList.Items(cur) = ListItem
            lvwList.Items(down) = tmpItem
            tmpItem.Selected = True
        End If
        If bFromCommandClick Then lvwList.Select()
    End Sub

    ''' <summary>
    ''' mLevel counts open folders. Create resets it to 0, each collapse lowers it and each expand
    ''' raises it.
    ''' </summary>
    Private Sub treeStruc_AfterCollapse(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles treeStruc.AfterCollapse
        mLevel = mLevel - 1
    End Sub

    ''' <summary>
    ''' Only nodes tagged "Field" are added; their key, the dotted path, becomes the list row's
    ''' path. cmdLisa_Click calls this with Nothing for the event arguments, which are not read.
    ''' </summary>
    Private Sub treeStruc_DblClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles treeStruc.MouseDoubleClick
        With treeStruc
            If LCase(CStr(.SelectedNode.Tag)) = "field" Then
                Call AddToList(.SelectedNode.Name)
            End If
        End With
    End Sub
    Private Sub treeStruc_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles treeStruc.AfterExpand
        With eventArgs.Node
            mLevel = mLevel + 1
            ' The first expansion replaces the "(empty)" placeholder with real fields. The tag
            ' change to "Folder" makes later expansions skip the reload.
            If LCase(CStr(.Tag)) = "foldernotexp" Then
                .Nodes.Clear()
                .Tag = "Folder"
                AddNodes(.Name)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Enter on a field node behaves like the add button, including the move to the next field.
    ''' </summary>
    Private Sub treeStruc_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles treeStruc.KeyDown
        If (eventArgs.KeyCode = System.Windows.Forms.Keys.Enter _
            And CStr(treeStruc.SelectedNode.Tag) = "Field") Then
            cmdLisa_Click(cmdLisa, New EventArgs)
        End If
    End Sub

    Private Sub treeStruc_NodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles treeStruc.NodeMouseClick
        Dim path As String
        ' Nodes whose key starts with "folder" are ignored unless efpFolders is set.
        If ((mFlags And enuFPickerFlags.efpFolders) = 0) _
          And (LCase(Strings.Left(eventArgs.Node.Name, 6)) = "folder") _
          Then Exit Sub
        path = eventArgs.Node.FullPath
        If ((mFlags And enuFPickerFlags.efpEmptyNode)) Then
            If (mFlags And enuFPickerFlags.efpEmptyRoot) Then
                path = Replace(path, mEmptyText, "",  , 1, vbTextCompare)
                If Strings.Left(path, 1) = "." Then path = Mid(path, 2)
            ElseIf LCase(CStr(eventArgs.Node.Tag)) = "empty" Then
                path = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index is 1-based: 1 is the name column, 2 the value column and 3 the format column.
    ''' </summary>
    Public Function GetListColumnsSize(ByVal index As Integer) As Integer
        GetListColumnsSize = lvwList.Columns(index - 1).Width
    End Function
    Public Sub SetListColumnSize(ByVal index As Integer, ByVal Width As Integer)
        lvwList.Columns(index - 1).Width = Width
    End Sub


    ''' <summary>
    ''' Resets levels, flags, related object and list columns. Flags set before this call are
    ''' overwritten with efpLinkN1.
    ''' </summary>
    Public Sub Initialize()
        mLevels = 2
        mFlags = enuFPickerFlags.efpLinkN1
        mRObject = Nothing
        mListIndex = -1
        Me.lvwList.Columns.Clear()
        ' Name and value split the list's current width; the format column has width 0, so it
        ' stays hidden while still carrying the format shown in the edit dialog.
        Me.lvwList.Columns.Add(UIStrings.SStr(UIStrings.safStrings.str_Name), CInt(lvwList.Width / 2))
        Me.lvwList.Columns.Add(UIStrings.SStr(UIStrings.safStrings.str_Value), CInt(lvwList.Width / 2))
        Me.lvwList.Columns.Add("Format", 0)
        lvwList.View = View.Details
        lvwList.HideSelection = False

        cmdLisa.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdAdd)
        cmdKustuta.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdDel)
        cmdEdit.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdEdit)
    End Sub



    ''' <summary>
    ''' Passes focus straight on to the tree so keyboard use starts there.
    ''' </summary>
    Private Sub ctlExcel_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        treeStruc.Focus()
    End Sub

    ''' <summary>
    ''' SubItem 0 returns the displayed name, 1 the value and 2 the format of the row.
    ''' </summary>
    Public Function ListItem(ByVal index As Integer,
                                Optional ByVal SubItem As Integer = 0) As String
        If SubItem = 0 Then
            ListItem = lvwList.Items(index).Text
        Else
            ListItem = lvwList.Items(index).SubItems(SubItem).Text
        End If
    End Function
    ''' <summary>
    ''' Each row carries the dotted path in Tag and the display name in Text (the translated path
    ''' when DisplayName is empty), then the value (the path when empty) and the format. mList
    ''' starts with 101 slots, indices 0 to 100.
    ''' </summary>
    Public Sub AddToList(ByVal FieldPath As String,
                          Optional ByVal DisplayName As String = "",
                          Optional ByVal Value As String = "",
                          Optional ByVal FieldFormat As String = "")
        On Error Resume Next
        Dim tmpItem As ListViewItem
        mListIndex = mListIndex + 1
        ' Grows the path array by five slots when full. For example, the 102nd add raises
        ' mListIndex to 101 > 100, so the upper bound becomes 105.
        If mListIndex > UBound(mList) Then
            ReDim Preserve mList(UBound(mList) + 5)
        End If
        If DisplayName <> "" Then
            tmpItem = lvwList.Items.Add(DisplayName)
        Else
            ' Without a display name, the row shows the path translated segment by segment into
            ' SAFLang.
            tmpItem = lvwList.Items.Add(Translate(FieldPath, , SAFLang))
        End If
        tmpItem.Tag = FieldPath

        If Value <> "" Then
            tmpItem.SubItems.Add(Value)
        Else
            ' Without a value, the path itself is stored as the value.
            tmpItem.SubItems.Add(FieldPath)
        End If
        If Len(FieldFormat) > 0 Then
            tmpItem.SubItems.Add(FieldFormat)
        Else
            tmpItem.SubItems.Add("")
        End If
        mList(mListIndex) = FieldPath
    End Sub
    ''' <summary>
    ''' Empties the list and puts mList back to 101 slots with no entries used.
    ''' </summary>
    Public Sub ClearList()
        ReDim mList(100)
        mListIndex = -1
        lvwList.Items.Clear()
    End Sub


    ''' <summary>
    ''' Fakes Ctrl+Down for the list's key handler. The flag makes that handler give focus back to
    ''' the list.
    ''' </summary>
    Private Sub XPDown_Click(sender As Object, e As EventArgs) Handles XPDown.Click
        bFromCommandClick = True
        ' Keys.Down (40) and Keys.Control (131072) share no bits, so Xor gives 131112, the same as
        ' Or: KeyCode is Down and Control is True.
        Call lvwList_KeyDown(lvwList, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Down Xor System.Windows.Forms.Keys.Control))
        bFromCommandClick = False
    End Sub

    Private Sub XPUp_Click(sender As Object, e As EventArgs) Handles XPUp.Click
        bFromCommandClick = True
        ' Same as the down button, with Keys.Up (38) Xor Keys.Control giving Ctrl+Up.
        Call lvwList_KeyDown(lvwList, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Up Xor System.Windows.Forms.Keys.Control))
        bFromCommandClick = False
    End Sub
End Class
