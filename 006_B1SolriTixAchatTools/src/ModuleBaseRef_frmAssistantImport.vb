' Drives a multi-pane import wizard on an SAP Business One form. Pane 1 loads a source file into a
' grid, pane 2 maps file columns to target fields, pane 3 (or pane 4 for business-partner and
' price-list imports) previews the transcoded rows, and pane 5 is shown while the import runs.
' LoadFile creates the Import_Tools object for the current ImportObjectType, and every later step
' reads or writes that object's MappageDefinition: the configuration list, the mapping grid,
' ApplyMapps, the preview and the import. A file must therefore be loaded before the mapping pane
' is built, and FlushMappage writes the grid back into the definition before it is applied or
' saved. File selection and the import run on separate STA threads; the import thread handle,
' ModeReverse, pTestImport and DoStopImport are the state shared between the event handlers and
' those threads.
Imports System.Windows.Forms
Imports formdll = MG2S_SBOClass.SBOTools
Imports base = B1_SolriTix_BaseRefLib.clsObjectForBaseRef
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef
Imports clt = MG2S_ClassLib.Objets
''' <summary>
''' The caller sets ImportObjectType before Form_Load runs. Form_Load uses it to decide which
''' controls are shown, and LoadFile uses it to pick the import class. During the wizard only the
''' cTypeImp combo changes it, switching between eBusinessPartner and ePriceList.
''' </summary>
Public Class ModuleBaseRef_frmAssistantImport
    Inherits clsSBOForms

    ''' <summary>
    ''' Bound to "ItemsList" on pane 1. LoadFile fills it with the raw file contents through
    ''' Import_Tools.BKFileLoad when a refresh is requested.
    ''' </summary>
    Private ImportListe As SAPbouiCOM.Grid
    ''' <summary>
    ''' Mapping grid ("ZeMapRules"). Its column layout depends on ModeReverse, so code that
    ''' addresses cells by column number (refreshEnabled, LoadMapRulesSpPrice) must match the layout
    ''' built by LoadStdMapRule or LoadMapRulesSpPrice.
    ''' </summary>
    Private MapsListe As SAPbouiCOM.Grid
    ''' <summary>
    ''' Preview grid ("ZePrevisu") filled by Import_Tools.TranscoddedLoad. Its data table is also
    ''' passed to GenereErrorFile after a failed import.
    ''' </summary>
    Private Preview As SAPbouiCOM.Grid

    ''' <summary>
    ''' Shared across instances. Each Form_Load appends the current value to the form UID and then
    ''' increments it, so several wizards can be open at once with distinct UIDs.
    ''' </summary>
    Private Shared TypeCount As Integer = 0

    ''' <summary>
    ''' Selects both the concrete class that LoadFile creates and the entry of
    ''' Import_Tools.MappageDefinition that every mapping step reads and writes.
    ''' </summary>
    Public ImportObjectType As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType
    ''' <summary>
    ''' Nothing until the first LoadFile call. Each LoadFile call replaces it with a new instance,
    ''' so a mapping loaded into the previous instance is not carried over.
    ''' </summary>
    Friend Import_Tools As B1_SolriTix_BaseRefLib.clsObjectForBaseRef

    ''' <summary>
    ''' Worker threads, both started in STA: OpenFileTrd runs openFile, and ImportTrd runs
    ''' DoImportStd or DoImportPrice. ImportTrd.IsAlive is the test used to refuse a second import
    ''' and to block closing the form.
    ''' </summary>
    Private OpenFileTrd As Threading.Thread
    Private ImportTrd As Threading.Thread
    ''' <summary>
    ''' True when the mapping grid uses the reverse layout, a free list of source-to-destination
    ''' rows with separators. LoadMapRulesSpPrice sets it from the "Reverse" data source or from a
    ''' loaded configuration, and FlushMappage copies it into the definition.
    ''' </summary>
    Private ModeReverse As Boolean = False
    ''' <summary>
    ''' Set by the stop button and reset at the start of each import routine. When it is true, the
    ''' routine returns right after the import without offering the error file.
    ''' </summary>
    Private DoStopImport As Boolean

    ''' <summary>
    ''' The button handler sets it just before starting the import thread. The import routines copy
    ''' it into Import_Tools.ImportToSAP_IsTest and skip the error-file prompt when it is true.
    ''' </summary>
    Private pTestImport As Boolean = False
    ''' <summary>
    ''' Progress window of the running import. Import_NotifyAvancement_Init creates it, and
    ''' Import_NotifyAvancement_End sets it back to Nothing.
    ''' </summary>
    Private Import_frmWait As IXVINOR_Waiter.clsWaiter
    ''' <summary>
    ''' Time of the last progress message, used to limit updates to about one per second.
    ''' </summary>
    Dim lastInfo As Date = Now

    ''' <summary>
    ''' Start time of the running import, used as the base of the remaining-time estimate.
    ''' </summary>
    Dim StartDateGen As Date = Now

    ''' <summary>
    ''' Cache for MyModule. It stays Nothing, and the search runs again on each access, as long as
    ''' clsModules.Modules holds no clsModuleBaseReference.
    ''' </summary>
    Private Shared _MyModule As clsModuleBaseReference = Nothing
    ''' <summary>
    ''' Lazily finds the first module of type clsModuleBaseReference in clsModules.Modules and
    ''' caches it. The ZeMapRules handler adds the concatenation and recoding helper forms to its
    ''' ColSboForms collection.
    ''' </summary>
    Public Shared ReadOnly Property MyModule() As clsModuleBaseReference
        Get
            If _MyModule Is Nothing Then
                For Each iModule As clsModules In clsModules.Modules
                    If TypeOf iModule Is clsModuleBaseReference Then
                        _MyModule = iModule

                        Exit For
                    End If
                Next
            End If

            Return _MyModule
        End Get
    End Property

    ''' <summary>
    ''' Builds the form from the .srf XML under a unique UID and fills the file-format and separator
    ''' combos. It then restores the last options from local settings and shows the controls
    ''' specific to ImportObjectType. Any exception is reported in the status bar.
    ''' </summary>
    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")

        Try

            Dim xmldoc As New Xml.XmlDocument
            ' With TypeCount at 0 the first wizard gets "IXVINOR_FAssImp0", the next
            ' "IXVINOR_FAssImp1", and so on.
            FormUID = "IXVINOR_FAssImp" & TypeCount.ToString
            TypeCount = TypeCount + 1
            xmldoc.Load(clt.AppPath(True) & "ModuleBaseRef_frmAssistantImport.srf")
            ' The UID attribute in the loaded XML is replaced before LoadFormWithSettings, so the
            ' form is created under the computed UID and not the one stored in the file.
            xmldoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOForm = formdll.LoadFormWithSettings(clsModules.AppName, xmldoc)


            SBOForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
            SBOForm.Items.Item("cSeparator").DisplayDesc = True
            SBOForm.Items.Item("cFileForm").DisplayDesc = True

            Dim itemCombo As SAPbouiCOM.ComboBox = SBOForm.Items.Item("cFileForm").Specific
            ' Adds one entry per Ref_Format member. The value is the member's integer as a string
            ' and the description is its name, so the "FileFormat" data source holds that integer
            ' string; "0" is the format that enables separator and start line below.
            For Each vRefFile In System.Enum.GetValues(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format))
                itemCombo.ValidValues.Add(CInt(vRefFile).ToString, System.Enum.GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format), vRefFile))
            Next
            itemCombo = SBOForm.Items.Item("cSeparator").Specific
            ' The chosen value is stored in the "Separator" data source and passed unchanged to
            ' Import_Tools.LoadFile as Separateur. "{TAB}" is the value kept for a tab separator.
            itemCombo.ValidValues.Add(";", "Point Virgule")
            itemCombo.ValidValues.Add("{TAB}", "Tabulation")
            itemCombo.ValidValues.Add(",", "Virgule")
            ' Appending "N" and keeping the first character always yields one character: a stored
            ' "Y" stays "Y", and an empty stored setting becomes "N". The key "ModeUdpate" is
            ' written with the same spelling on close, so the read and the save must stay in step.
            SBOForm.DataSources.UserDataSources.Item("Add").ValueEx = Left(clt.LocalGetSetting(clsModules.AppName, "ConfigImp", "ModeAdd", "Y") + "N", 1)
            SBOForm.DataSources.UserDataSources.Item("Update").ValueEx = Left(clt.LocalGetSetting(clsModules.AppName, "ConfigImp", "ModeUdpate", "N") + "N", 1)
            SBOForm.DataSources.UserDataSources.Item("Separator").ValueEx = clt.LocalGetSetting(clsModules.AppName, "ConfigImp", "Separator", ";")
            ' StartData defaults to "3" and is passed to Import_Tools.LoadFile as startdata. Its
            ' control is only enabled for format "0".
            SBOForm.DataSources.UserDataSources.Item("StartData").ValueEx = clt.LocalGetSetting(clsModules.AppName, "ConfigImp", "StartData", "3")
            ' The saved format is cut to its first character (default "0") and selected with
            ' psk_Index. It is therefore treated as a position in the combo list, which follows
            ' the enum order used to fill it.
            CType(SBOForm.Items.Item("cFileForm").Specific, SAPbouiCOM.ComboBox).SelectExclusive(Left(clt.LocalGetSetting(clsModules.AppName, "ConfigImp", "FileFormat", "0") + "0", 1), SAPbouiCOM.BoSearchKey.psk_Index)

            ' Start line and separator apply only to format "0"; for other formats these controls
            ' are disabled. The cFileForm combo-select handler repeats the same rule.
            Dim isEnabled As Boolean = SBOForm.DataSources.UserDataSources.Item("FileFormat").ValueEx = "0"
            With SBOForm.Items
                .Item("lStartData").Enabled = isEnabled
                .Item("tStartData").Enabled = isEnabled
                .Item("lSeparator").Enabled = isEnabled
                .Item("cSeparator").Enabled = isEnabled
            End With
            ' The grid references are taken once here and used by every later handler.
            ImportListe = SBOForm.Items.Item("ItemsList").Specific
            MapsListe = SBOForm.Items.Item("ZeMapRules").Specific
            Preview = SBOForm.Items.Item("ZePrevisu").Specific

            ' The form is frozen while controls are shown or hidden, so it redraws once. The
            ' freeze is released after PaneLevel is set.
            SBOForm.Freeze(True)
            ' Business partners and price lists share one wizard. cTypeImp chooses between them
            ' (default "CardCode"), and cPriceList lists OPLN price lists by number and name. The
            ' reverse-mode and fixed-key controls are only made visible for these two types.
            If ImportObjectType = enImportObjectType.eBusinessPartner OrElse ImportObjectType = enImportObjectType.ePriceList Then
                With SBOForm.Items

                    formdll.UI.ComboBox.LoadValidValuesByInLine(.Item("cPriceList").Specific, "Select ""ListNum"", ""ListName"" from OPLN")
                    CType(.Item("cTypeImp").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("CardCode", "Partenaire")
                    CType(.Item("cTypeImp").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("ListNum", "Liste de prix")
                    CType(.Item("cTypeImp").Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                    CType(.Item("cPriceList").Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                    SBOForm.DataSources.UserDataSources.Item("TypePrix").ValueEx = "CardCode"

                    .Item("chReverse").Visible = True
                    .Item("cTypeImp").Visible = True
                    .Item("LabType").Visible = True
                    .Item("chDefKey").Visible = True
                    .Item("tCardCode").Visible = True
                End With
            End If

            ' For translations the add/update checkboxes are moved to pane 10, which this form
            ' never shows, so they stay hidden. DoImportStd uses full mode for translations
            ' regardless of them.
            If ImportObjectType = enImportObjectType.eTradType Then
                SBOForm.Items.Item("chUpdate").FromPane = 10
                SBOForm.Items.Item("chAdd").FromPane = 10
                SBOForm.Items.Item("bRunImport").Specific.Caption = "Importer les traductions"
            End If

            ' For user tables the target table is picked in cUDT, which is filled with OUTB tables
            ' whose ObjectType is '0'. LoadFile refuses to continue while the "UsrTbName" data
            ' source is empty.
            If ImportObjectType = enImportObjectType.eUserTable Then
                With SBOForm.Items
                    .Item("bRunImport").Specific.Caption = "Importer"
                    formdll.UI.ComboBox.LoadValidValuesByInLine(.Item("cUDT").Specific, "SELECT ""TableName"" from ""OUTB"" where ""ObjectType""='0'")
                    .Item("lUDT").Visible = True
                    .Item("cUDT").Visible = True
                    CType(.Item("cUDT").Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription

                End With

            End If


            ' The wizard always starts on pane 1, file selection.
            SBOForm.PaneLevel = 1
            SBOForm.Freeze(False)

            ' These options are set on the shared company object clsModules.sbocomp. They
            ' therefore stay in effect for any other code using it after this form is opened.
            clsModules.sbocomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            clsModules.sbocomp.XMLAsString = True
        Catch ex As Exception
            formdll.SetStatusBarMessage("Erreur au chargement de l'assistant d'import : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs before SAP handles the event. Clicking cMapRule rebuilds its list first, so
    ''' configurations saved since the last load appear in the drop-down. Closing is refused while
    ''' the import thread is alive, by setting pBubbleEvent to False.
    ''' </summary>
    Public Overrides Sub Form_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case pEvent.ItemUID
                        Case "cMapRule"
                            LoadConfigurations()
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If Not ImportTrd Is Nothing AndAlso ImportTrd.IsAlive Then
                        clsModules.sboapp.MessageBox("Un import est en cours. Fermeture de l'assistant impossible.", 1, "Ok")
                        pBubbleEvent = False
                    End If
                    ' Form layout and wizard options are saved on every close attempt, including
                    ' one refused just above. The keys match those read in Form_Load.
                    formdll.FormSaveSettings(clsModules.AppName, FormUID)
                    clt.LocalSaveSetting(clsModules.AppName, "ConfigImp", "ModeAdd", SBOForm.DataSources.UserDataSources.Item("Add").ValueEx)
                    clt.LocalSaveSetting(clsModules.AppName, "ConfigImp", "ModeUdpate", SBOForm.DataSources.UserDataSources.Item("Update").ValueEx)
                    clt.LocalSaveSetting(clsModules.AppName, "ConfigImp", "Separator", SBOForm.DataSources.UserDataSources.Item("Separator").ValueEx)
                    clt.LocalSaveSetting(clsModules.AppName, "ConfigImp", "StartData", SBOForm.DataSources.UserDataSources.Item("StartData").ValueEx)
                    clt.LocalSaveSetting(clsModules.AppName, "ConfigImp", "FileFormat", SBOForm.DataSources.UserDataSources.Item("FileFormat").ValueEx)
            End Select

            Exit Sub

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_BeforeItemEvent :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Main event dispatcher. Several branches freeze the form without unfreezing it themselves.
    ''' The Freeze(False) after the Try block releases the form on every path that reaches the end
    ''' of the method, including after an exception.
    ''' </summary>
    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bFileSrc"
                            ' The file dialog runs on its own STA thread, the apartment state an
                            ' OpenFileDialog needs, so this handler returns to SAP immediately.
                            ' openFile writes the chosen path back into tFileName.
                            OpenFileTrd = New Threading.Thread(AddressOf openFile)
                            OpenFileTrd.SetApartmentState(Threading.ApartmentState.STA)
                            OpenFileTrd.Start()

                        Case "bLoadFile"
                            If SBOForm.Items.Item("tFileName").Specific.String = "" Then
                                clsModules.sboapp.MessageBox("Veuillez sélectionner un fichier source", 1, "Ok")
                                Exit Sub
                            End If
                            ' Reloads with the default pRefresh=True, which also refills the pane
                            ' 1 grid.
                            LoadFile()
                        Case "bStopImp"
                            ' MessageBox returns the 1-based index of the pressed button, so 1
                            ' means "Oui". Two flags are set: the one on Import_Tools is handed to
                            ' the running import, and DoStopImport makes the import routine return
                            ' without the error-file prompt.
                            If clsModules.sboapp.MessageBox("Confirmez vous l'arret de l'import en cours ? ", 1, "Oui", "Non") = 1 Then
                                DoStopImport = True
                                Import_Tools.ImportToSAP_StopCurrentImport = True
                            End If

                        Case "bSuivant"
                            ' Forward navigation. From pane 1 the file is reloaded without
                            ' refreshing the grid, which rebuilds Import_Tools; only then are the
                            ' configuration list and mapping rules built from its definition. From
                            ' pane 2 the mapping is applied and the preview built. Business
                            ' partners and price lists then jump to pane 4, while other types go
                            ' to pane 3.
                            Select Case SBOForm.PaneLevel
                                Case 1
                                    If SBOForm.Items.Item("tFileName").Specific.String = "" Then
                                        clsModules.sboapp.MessageBox("Veuillez sélectionner un fichier source", 1, "Ok")
                                        Exit Sub
                                    End If
                                    ' LoadFile returns False when the user-table name is missing
                                    ' or Import_Tools.LoadFile reports an error, and the wizard
                                    ' then stays on pane 1.
                                    If Not LoadFile(False) Then Exit Sub
                                    SBOForm.PaneLevel += 1
                                    LoadConfigurations()
                                    LoadMapRules()
                                Case 2
                                    If ApplyMapps() Then
                                        If ImportObjectType = enImportObjectType.eBusinessPartner OrElse ImportObjectType = enImportObjectType.ePriceList Then
                                            ' Restores the delete-old-prices options under a
                                            ' section name built from the enum name. For example,
                                            ' "Import" & "ePriceList" gives "ImportePriceList".
                                            ' DoImportPrice writes the same keys.
                                            SBOForm.DataSources.UserDataSources.Item("DelPer").ValueEx = clt.LocalGetSetting(clsModules.AppName, "Import" & ImportObjectType.ToString, "DelPer", "N")
                                            SBOForm.DataSources.UserDataSources.Item("DelQte").ValueEx = clt.LocalGetSetting(clsModules.AppName, "Import" & ImportObjectType.ToString, "DelQte", "N")
                                        End If
                                        ' The add-line menu belongs to the reverse mapping grid,
                                        ' so it is removed when leaving pane 2.
                                        If SBOForm.Menu.Exists("IXVINOR_ADD_LINE") Then
                                            SBOForm.Menu.RemoveEx("IXVINOR_ADD_LINE")
                                        End If
                                        LoadPrevisu()

                                        If ImportObjectType = enImportObjectType.eUserTable Then
                                            SBOForm.Items.Item("lSpecKey").Visible = True
                                            SBOForm.Items.Item("chSpecKey").Visible = True
                                            SBOForm.Items.Item("cSpecKey").Visible = True
                                            ' Fills cSpecKey with the user table's fields as 'U_'
                                            ' + AliasID. The concatenation operator and the FROM
                                            ' clause depend on isB1HVersion. The table ID is
                                            ' matched case-insensitively as "@" plus the cleaned
                                            ' table name, so a table named MYTAB is looked up as
                                            ' '@MYTAB'.
                                            formdll.UI.ComboBox.LoadValidValuesByXML(FormUID, "cSpecKey", "SELECT 'U_'" & IIf(clsModules.isB1HVersion, "||", "+") & """AliasID"" FROM CUFD where UPPER(""TableID"") = UPPER('@" & clt.StrClean(SBOForm.DataSources.UserDataSources.Item("UsrTbName").ValueEx, False) & "') ")
                                        End If

                                        If ImportObjectType = enImportObjectType.eBusinessPartner OrElse ImportObjectType = enImportObjectType.ePriceList Then
                                            SBOForm.PaneLevel = 4
                                        Else
                                            SBOForm.PaneLevel = 3
                                        End If

                                    End If
                            End Select

                        Case "bPrecedent"
                            ' Backward navigation. Pane 4 returns directly to pane 2, because
                            ' business-partner and price-list imports never pass through pane 3.
                            ' Returning to pane 2 re-runs refreshEnabled, which also re-adds the
                            ' add-line menu in reverse mode; going back further removes that menu.
                            If SBOForm.PaneLevel > 1 Then
                                If SBOForm.PaneLevel = 4 Then
                                    SBOForm.PaneLevel = 2
                                Else
                                    SBOForm.PaneLevel = SBOForm.PaneLevel - 1
                                End If
                                If SBOForm.PaneLevel = 2 Then
                                    refreshEnabled(-1)
                                Else
                                    If SBOForm.Menu.Exists("IXVINOR_ADD_LINE") Then
                                        SBOForm.Menu.RemoveEx("IXVINOR_ADD_LINE")
                                    End If
                                End If
                            End If


                        Case "bRunTest"
                            ' Each import button refuses to start while an import thread is still
                            ' running. It sets pTestImport before starting the thread that reads
                            ' it and runs the import on its own STA thread. bRunTest and
                            ' bRunImport use DoImportStd; bTestImpP and bImportP use
                            ' DoImportPrice.
                            If Not ImportTrd Is Nothing AndAlso ImportTrd.IsAlive Then
                                clsModules.sboapp.MessageBox("Un import est déja en cours", 1, "Ok")
                                Exit Sub
                            End If
                            pTestImport = True
                            ImportTrd = New Threading.Thread(AddressOf DoImportStd)
                            ImportTrd.SetApartmentState(Threading.ApartmentState.STA)
                            ImportTrd.Start()

                        Case "bSaveConf"
                            SaveConfiguration()

                        Case "bRunImport"
                            If Not ImportTrd Is Nothing AndAlso ImportTrd.IsAlive Then
                                clsModules.sboapp.MessageBox("Un import est déja en cours", 1, "Ok")
                                Exit Sub
                            End If
                            pTestImport = False
                            ImportTrd = New Threading.Thread(AddressOf DoImportStd)
                            ImportTrd.SetApartmentState(Threading.ApartmentState.STA)
                            ImportTrd.Start()

                        Case "bTestImpP"
                            If Not ImportTrd Is Nothing AndAlso ImportTrd.IsAlive Then
                                clsModules.sboapp.MessageBox("Un import est déja en cours", 1, "Ok")
                                Exit Sub
                            End If
                            pTestImport = True
                            ImportTrd = New Threading.Thread(AddressOf DoImportPrice)
                            ImportTrd.SetApartmentState(Threading.ApartmentState.STA)
                            ImportTrd.Start()

                        Case "bImportP"
                            If Not ImportTrd Is Nothing AndAlso ImportTrd.IsAlive Then
                                clsModules.sboapp.MessageBox("Un import est déja en cours", 1, "Ok")
                                Exit Sub
                            End If
                            pTestImport = False
                            ImportTrd = New Threading.Thread(AddressOf DoImportPrice)
                            ImportTrd.SetApartmentState(Threading.ApartmentState.STA)
                            ImportTrd.Start()
                        ' The fixed-key fields (card code and price list) are enabled only while
                        ' the "DefineKey" checkbox is checked. Focus is first moved to cTypeImp.
                        Case "chDefKey"
                            SBOForm.ActiveItem = "cTypeImp"
                            SBOForm.Items.Item("tCardCode").Enabled = SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y"
                            SBOForm.Items.Item("cPriceList").Enabled = SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y"

                        ' Toggling reverse mode drops the selected configuration. LoadMapRules
                        ' then rebuilds the grid in the layout given by the "Reverse" data source.
                        Case "chReverse"
                            SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx = ""
                            LoadMapRules()
                        Case "ZePrevisu"
                            ' Applies to the grouped preview; LoadPrevisu sets CollapseLevel to 1
                            ' for business partners and price lists. Clicking "Créer dans SAP" on
                            ' a leaf copies that row's value to every leaf under the same parent.
                            ' The scan starts just below the parent and stops at the first row
                            ' with another parent: for a parent at row 3 with leaves 4 to 6, a
                            ' click on row 5 sets rows 4, 5 and 6. The freeze is released at the
                            ' end of Form_ItemEvent.
                            If pEvent.ColUID = "Créer dans SAP" AndAlso Preview.CollapseLevel > 0 Then
                                Dim rowIndex As Integer = pEvent.Row
                                Dim pIdx As Integer
                                Dim vActive As String
                                If rowIndex >= 0 AndAlso Preview.Rows.IsLeaf(rowIndex) Then
                                    pIdx = Preview.Rows.GetParent(rowIndex)
                                    vActive = Preview.DataTable.GetValue("Créer dans SAP", Preview.GetDataTableRowIndex(rowIndex))
                                    SBOForm.Freeze(True)
                                    For i As Integer = pIdx + 1 To Preview.Rows.Count - 1
                                        If Preview.Rows.GetParent(i) <> pIdx Then Exit For
                                        Preview.DataTable.SetValue("Créer dans SAP", Preview.GetDataTableRowIndex(i), vActive)
                                    Next
                                End If
                            End If


                    End Select
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cFileForm"
                            ' Same rule as in Form_Load: separator and start line are enabled only
                            ' for format "0".
                            Dim isEnabled As Boolean = SBOForm.DataSources.UserDataSources.Item("FileFormat").ValueEx = "0"
                            With SBOForm.Items
                                .Item("lStartData").Enabled = isEnabled
                                .Item("tStartData").Enabled = isEnabled
                                .Item("lSeparator").Enabled = isEnabled
                                .Item("cSeparator").Enabled = isEnabled
                            End With
                        Case "cSeparator"
                            ' Changing the separator with a file selected reloads the file so
                            ' Import_Tools parses it again. The pane 1 grid is refreshed only if
                            ' the user agrees.
                            If SBOForm.Items.Item("tFileName").Specific.String = "" Then Exit Select
                            LoadFile(clsModules.sboapp.MessageBox("Recharger la prévisualisation du fichier?", 1, "Oui", "Non") = 1)
                        Case "ZeMapRules"
                            ' A new source was picked for a mapping row, and "Concat" or "Recod"
                            ' open a helper form for that data-table row. In the normal layout the
                            ' read-only "Source" label follows the choice: "UDV" gives
                            ' "Utilisateur", "-1" gives "Aucune", anything else gives "Fichier".
                            ' "Valeur" is cleared unless the row is Concat or Recod. In the
                            ' reverse layout the "Destination" label becomes "Importé" only when
                            ' both source and destination are set.
                            If pEvent.ColUID = "Champ Source" Then
                                SBOForm.Freeze(True)
                                ' Only leaf rows map to a data-table row; group header rows are
                                ' ignored.
                                If MapsListe.Rows.IsLeaf(pEvent.Row) Then
                                    Dim iDtRow As Integer = MapsListe.GetDataTableRowIndex(pEvent.Row)
                                    Dim iForm As ModuleBaseRef_frmGenConcatenation = Nothing
                                    If MapsListe.DataTable.GetValue("Champ Source", iDtRow) = "Concat" Then
                                        iForm = New ModuleBaseRef_frmGenConcatenation
                                        iForm.Mode = ModuleBaseRef_frmGenConcatenation.enMode.Concatenation
                                        iForm.parentform = Me
                                        iForm.parentdtrow = iDtRow

                                    End If
                                    If MapsListe.DataTable.GetValue("Champ Source", iDtRow) = "Recod" Then
                                        iForm = New ModuleBaseRef_frmGenConcatenation
                                        iForm.Mode = ModuleBaseRef_frmGenConcatenation.enMode.Recodification
                                        iForm.parentform = Me
                                        iForm.parentdtrow = iDtRow

                                    End If
                                    If ModeReverse = False Then
                                        ' The label column is made editable only for the write and
                                        ' locked again afterwards.
                                        MapsListe.Columns.Item("Source").Editable = True
                                        If MapsListe.DataTable.GetValue("Champ Source", iDtRow) = "UDV" Then
                                            MapsListe.DataTable.SetValue("Source", iDtRow, "Utilisateur")
                                        Else
                                            If MapsListe.DataTable.GetValue("Champ Source", iDtRow) <> "Concat" AndAlso MapsListe.DataTable.GetValue("Champ Source", iDtRow) <> "Recod" Then

                                                MapsListe.DataTable.SetValue("Valeur", iDtRow, "")

                                            End If
                                            MapsListe.DataTable.SetValue("Source", iDtRow, IIf(MapsListe.DataTable.GetValue("Champ Source", iDtRow) = "-1", "Aucune", "Fichier"))
                                        End If

                                        MapsListe.Columns.Item("Source").Editable = False
                                    Else
                                        MapsListe.Columns.Item("Destination").Editable = True
                                        If MapsListe.DataTable.GetValue("Champ destination", iDtRow) <> "-1" AndAlso MapsListe.DataTable.GetValue("Champ Source", iDtRow) <> "-1" Then
                                            MapsListe.DataTable.SetValue("Destination", iDtRow, "Importé")
                                        Else
                                            MapsListe.DataTable.SetValue("Destination", iDtRow, "Aucune")
                                        End If

                                        MapsListe.Columns.Item("Destination").Editable = False
                                    End If
                                    ' Re-applies per-row editability and puts focus on the next
                                    ' cell to fill in the modified row.
                                    refreshEnabled(iDtRow)
                                    ' The helper form is loaded first, then given the file's
                                    ' column names as choices, then prefilled from the row's
                                    ' current "Valeur".
                                    If Not iForm Is Nothing Then
                                        iForm.Form_Load()
                                        For i As Integer = 0 To Import_Tools.ColCount - 1
                                            iForm.fileVals.ValidValues.Add(Import_Tools.colName(i), Import_Tools.colName(i))
                                        Next
                                        If iForm.Mode = ModuleBaseRef_frmGenConcatenation.enMode.Concatenation Then
                                            iForm.SourceVal.Value = MapsListe.DataTable.GetValue("Valeur", iDtRow)
                                        Else
                                            Dim vVal As String = MapsListe.DataTable.GetValue("Valeur", iDtRow)
                                            ' A recoding is stored as name{source}. For "CONV{A}",
                                            ' the name "CONV" is looked up in @MG2S_DVT_RECOD_REF;
                                            ' only if it exists is RecodName set to "CONV" and
                                            ' SourceVal to "A", the text after "{" minus its last
                                            ' character.
                                            If vVal <> "" AndAlso vVal.Contains("{") Then
                                                If formdll.GetSelect("SELECT 1 from ""@MG2S_DVT_RECOD_REF"" where ""U_Name""='" & clt.StrClean(vVal.Substring(0, vVal.IndexOf("{")), False) & "'") = "1" Then
                                                    iForm.RecodName.Value = vVal.Substring(0, vVal.IndexOf("{"))
                                                    Dim vval2 As String = vVal.Substring(vVal.IndexOf("{") + 1)
                                                    iForm.SourceVal.Value = Left(vval2, vval2.Length - 1)
                                                End If

                                            End If

                                        End If
                                        ' The helper form is kept in the module's form collection.
                                        MyModule.ColSboForms.Add(iForm)
                                    End If
                                End If
                                SBOForm.Items.Item("ZeMapRules").Update()
                            End If
                            ' A destination was chosen in the reverse layout. The "Destination"
                            ' label follows the same rule as in the source branch above.
                            If pEvent.ColUID = "Champ destination" Then
                                SBOForm.Freeze(True)
                                MapsListe.Columns.Item("Destination").Editable = True
                                If MapsListe.Rows.IsLeaf(pEvent.Row) Then
                                    Dim iDtRow As Integer = MapsListe.GetDataTableRowIndex(pEvent.Row)
                                    If MapsListe.DataTable.GetValue("Champ destination", iDtRow) <> "-1" AndAlso MapsListe.DataTable.GetValue("Champ Source", iDtRow) <> "-1" Then
                                        MapsListe.DataTable.SetValue("Destination", iDtRow, "Importé")
                                    Else
                                        MapsListe.DataTable.SetValue("Destination", iDtRow, "Aucune")
                                    End If
                                    refreshEnabled(iDtRow)
                                End If

                                MapsListe.Columns.Item("Destination").Editable = False
                                SBOForm.Items.Item("ZeMapRules").Update()
                            End If
                        ' Switches the import between business partner and price list; the
                        ' fixed-key checkbox caption and its linked field follow. LoadFile creates
                        ' the same class (clsSPPriceForBaseRef) for both types, but
                        ' MappageDefinition is indexed by ImportObjectType, so the mapping
                        ' definition in use changes.
                        Case "cTypeImp"
                            Dim isReverse As String = SBOForm.DataSources.UserDataSources.Item("TypePrix").ValueEx
                            Select Case isReverse
                                Case "CardCode"
                                    ImportObjectType = enImportObjectType.eBusinessPartner
                                    SBOForm.Items.Item("chDefKey").Specific.Caption = "Définir le partenaire"
                                    SBOForm.Items.Item("chDefKey").LinkTo = "tCardCode"
                                    SBOForm.Items.Item("tCardCode").Visible = True
                                    SBOForm.Items.Item("cPriceList").Visible = False
                                Case "ListNum"
                                    ImportObjectType = enImportObjectType.ePriceList
                                    SBOForm.Items.Item("chDefKey").Specific.Caption = "Définir la liste de prix"
                                    SBOForm.Items.Item("chDefKey").LinkTo = "cPriceList"
                                    SBOForm.Items.Item("tCardCode").Visible = False
                                    SBOForm.Items.Item("cPriceList").Visible = True

                            End Select
                        Case "cMapRule"
                            LoadMapRules()

                    End Select

                    Exit Select

                ' Copies the first column of the first chosen row into the "CardCode" data source,
                ' or clears it when nothing was chosen.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pEvent.ItemUID = "tCardCode" Then
                        Dim oCFLEvento As SAPbouiCOM.ChooseFromListEvent = pEvent
                        If Not oCFLEvento.SelectedObjects Is Nothing AndAlso oCFLEvento.SelectedObjects.Rows.Count > 0 Then
                            SBOForm.DataSources.UserDataSources.Item("CardCode").ValueEx = oCFLEvento.SelectedObjects.GetValue(0, 0)
                        Else
                            SBOForm.DataSources.UserDataSources.Item("CardCode").ValueEx = ""
                        End If
                    End If

            End Select

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_ItemEvent :" & ex.Message)
        End Try
        SBOForm.Freeze(False)

    End Sub
    ''' <summary>
    ''' Handles the form's "Nouvelle correspondance" menu after SAP's own processing. It appends a
    ''' row to the reverse mapping grid, preset as a user value ("UDV") with no destination, so the
    ''' user types the value and then picks a destination.
    ''' </summary>
    Public Overrides Sub Form_MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.MenuUID = "IXVINOR_ADD_LINE" AndAlso pEvent.BeforeAction = False Then
                SBOForm.Freeze(True)
                MapsListe.DataTable.Rows.Add(1)
                ' The new row is the last data-table row.
                Dim pRow As Integer = MapsListe.DataTable.Rows.Count - 1
                MapsListe.DataTable.SetValue("Destination", pRow, "Aucune")
                MapsListe.DataTable.SetValue("ZU_NAME", pRow, "")
                MapsListe.DataTable.SetValue("Champ Source", pRow, "UDV")
                MapsListe.DataTable.SetValue("Valeur", pRow, "")

                MapsListe.DataTable.SetValue("Champ destination", pRow, "-1")
                SBOForm.Freeze(False)
                ' Called after unfreezing. It makes the new row's value cell editable and moves
                ' focus to it.
                refreshEnabled(pRow)
            End If

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_MenuEvents :" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the configuration combo: an empty entry ("Aucune") followed by the saved
    ''' configurations of the current object type. The previous selection is kept only if it still
    ''' exists; otherwise both "MapRule" and "ConfName" end up empty.
    ''' </summary>
    Private Sub LoadConfigurations()
        SBOForm.Items.Item("cMapRule").DisplayDesc = True
        Dim itemcombo As SAPbouiCOM.ComboBox = SBOForm.Items.Item("cMapRule").Specific
        formdll.ClearComboBox(itemcombo)
        Dim iRef As String = SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx
        SBOForm.DataSources.UserDataSources.Item("ConfName").ValueEx = ""
        SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx = ""

        itemcombo.ValidValues.Add("", "Aucune")

        For Each ic As String In Import_Tools.MappageDefinition(ImportObjectType).ListOfConfiguration
            itemcombo.ValidValues.Add(ic, ic)
            If ic = iRef Then
                SBOForm.DataSources.UserDataSources.Item("ConfName").ValueEx = iRef
                SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx = iRef
            End If
        Next

    End Sub
    ''' <summary>
    ''' Articles and translations use the fixed layout with a currency column. Every other type
    ''' (business partners, price lists, user tables) uses LoadMapRulesSpPrice, which also supports
    ''' the reverse layout.
    ''' </summary>
    Private Sub LoadMapRules()
        Select Case ImportObjectType
            Case enImportObjectType.eArticles
                LoadStdMapRule()
            Case enImportObjectType.eTradType
                LoadStdMapRule()
            Case Else
                LoadMapRulesSpPrice()

        End Select


    End Sub
    ''' <summary>
    ''' Builds the fixed mapping grid: one row per target field of the definition, with combos of
    ''' source fields. Each row is then filled from the selected configuration, if one is chosen. A
    ''' grid with more than one row is only replaced after confirmation.
    ''' </summary>
    Private Sub LoadStdMapRule()
        Try

            Dim L_Config As B1_SolriTix_BaseRefLib.clsMapps
            Dim ItemConf As String = SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx
            If MapsListe.Rows.Count > 1 Then
                ' Answer 2 ("Non") jumps to K_Exit, which still unfreezes the form.
                If clsModules.sboapp.MessageBox("Les régles de correspondances préalablement définis vont être perdues. Confirmer?", 1, "Oui", "Non") = 2 Then GoTo K_Exit
            End If
            ' Loading a named configuration fills the definition. With no configuration selected,
            ' the definition keeps whatever it already holds.
            If ItemConf <> "" Then Import_Tools.MappageDefinition(ImportObjectType).Load(ItemConf)
            L_Config = Import_Tools.MappageDefinition(ImportObjectType)
            SBOForm.Freeze(True)
            SBOForm.DataSources.UserDataSources.Item("ConfName").ValueEx = ItemConf

            ' The query only defines the column names and types through its single constant row,
            ' and Rows.Clear below removes that row. isB1HVersion adds "from dummy", which the
            ' other branch omits.
            MapsListe.DataTable.ExecuteQuery("select cast('Aucune' as varchar(20)) as ""Source"", cast('' as varchar(250))  as ""Champ destination"", " & _
             " cast('' as varchar(250)) as ""ZU_NAME"",  " & _
             " cast('-1' as varchar(250)) as ""Champ Source"", cast('' as varchar(250)) as ""Valeur""," & _
         " cast('-1' as varchar(250)) as ""Champ Source Devise"" " & IIf(clsModules.isB1HVersion, "from dummy", ""))
            MapsListe.DataTable.Rows.Clear()
            With MapsListe.DataTable

                Dim ItemID, tagetTable As String
                Dim iRow As Integer

                ' CorrespondanceTargetFields_ZU maps each target field shown in "Champ
                ' destination" to the value kept in the hidden "ZU_NAME" column. FlushMappage
                ' passes that value to addMapps.
                For Each ItemID In Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU.Keys
                    tagetTable = Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU(ItemID)
                    .Rows.Add(1)
                    iRow = .Rows.Count - 1
                    .SetValue("Source", iRow, "Aucune")
                    .SetValue("Champ destination", iRow, ItemID)
                    .SetValue("ZU_NAME", iRow, tagetTable)
                    .SetValue("Champ Source", iRow, "-1")
                    .SetValue("Champ Source Devise", iRow, "-1")
                Next

            End With


            MapsListe.Columns.Item("ZU_NAME").Visible = False
            MapsListe.Columns.Item("Valeur").Editable = False
            MapsListe.Columns.Item("Source").Editable = False
            MapsListe.Columns.Item("Champ Source Devise").Editable = False
            MapsListe.Columns.Item("Champ destination").Editable = False
            ' "Champ Source" offers the definition's SourceFields: the keys are stored in the cell
            ' and the descriptions are shown. Besides file columns, the code gives special meaning
            ' to "-1" (unmapped), "UDV" (user value), "Concat" and "Recod".
            MapsListe.Columns.Item("Champ Source Devise").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            MapsListe.Columns.Item("Champ Source").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox

            CType(MapsListe.Columns.Item("Champ Source"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            CType(MapsListe.Columns.Item("Champ Source"), SAPbouiCOM.ComboBoxColumn).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
            CType(MapsListe.Columns.Item("Champ Source Devise"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            CType(MapsListe.Columns.Item("Champ Source Devise"), SAPbouiCOM.ComboBoxColumn).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription

            Dim fileSrcField As String
            Dim filesrcDesc As String
            For Each fileSrcField In Import_Tools.MappageDefinition(ImportObjectType).SourceFields.Keys
                filesrcDesc = Import_Tools.MappageDefinition(ImportObjectType).SourceFields(fileSrcField)
                CType(MapsListe.Columns.Item("Champ Source"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(fileSrcField, filesrcDesc)

            Next

            Dim fileSrcDField As String
            Dim filesrcDDesc As String
            ' "Champ Source Devise" offers SourceDFields. ApplyMapps ignores "-1" and values
            ' starting with "DFLT :" when collecting used columns.
            For Each fileSrcDField In Import_Tools.MappageDefinition(ImportObjectType).SourceDFields.Keys
                filesrcDDesc = Import_Tools.MappageDefinition(ImportObjectType).SourceDFields(fileSrcDField)
                CType(MapsListe.Columns.Item("Champ Source Devise"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(fileSrcDField, filesrcDDesc)

            Next

            Dim pRow As Integer
            Dim CurrentValue As String
            ' Restores each row from the configuration by target field. File-sourced rows get the
            ' column key and "Fichier", and Concat and Recod rows also keep their expression in
            ' "Valeur". User values keep the constant in "Valeur" with "Utilisateur", and targets
            ' absent from the configuration are reset to unmapped.
            For iRow As Integer = 0 To MapsListe.DataTable.Rows.Count - 1
                pRow = iRow
                CurrentValue = MapsListe.DataTable.GetValue("Champ destination", pRow)
                Dim iMapps As B1_SolriTix_BaseRefLib.clsMapps.clsMappsLines = L_Config.GetMappDefByTarget(CurrentValue)
                If Not iMapps Is Nothing Then

                    If iMapps.SourceField <> "UDV" Then
                        MapsListe.DataTable.SetValue("Champ Source", pRow, iMapps.SourceFileColNum)
                        MapsListe.DataTable.SetValue("Source", pRow, "Fichier")
                        If iMapps.SourceFileColNum = "Concat" OrElse iMapps.SourceFileColNum = "Recod" Then
                            MapsListe.DataTable.SetValue("Valeur", pRow, iMapps.DefaultValue)
                        End If
                    Else
                        MapsListe.DataTable.SetValue("Champ Source", pRow, "UDV")
                        MapsListe.DataTable.SetValue("Valeur", pRow, iMapps.DefaultValue)
                        MapsListe.DataTable.SetValue("Source", pRow, "Utilisateur")
                    End If
                    ' The currency source is restored only for targets whose name starts with
                    ' "Liste px : ".
                    If CurrentValue.StartsWith("Liste px : ") Then
                        MapsListe.DataTable.SetValue("Champ Source Devise", pRow, iMapps.SourceDeviseFileColNum)
                    End If
                Else
                    MapsListe.DataTable.SetValue("Champ Source", pRow, "-1")
                    MapsListe.DataTable.SetValue("Source", pRow, "Aucune")
                    MapsListe.DataTable.SetValue("Valeur", pRow, "")
                End If


            Next

            ' The currency column is shown only for articles, although translations share this
            ' layout.
            If ImportObjectType <> enImportObjectType.eArticles Then MapsListe.Columns.Item("Champ Source Devise").Visible = False

            ' -1 matches no data-table row, so editability is refreshed without moving focus.
            refreshEnabled(-1)

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : LoadMapRules :" & ex.Message)
        End Try
K_Exit:
        SBOForm.Freeze(False)

    End Sub
    ''' <summary>
    ''' Builds the mapping grid for business partners, price lists and user tables in one of two
    ''' layouts. The normal layout has one row per target field, as in LoadStdMapRule but without
    ''' the currency column. The reverse layout is a free list where each row maps a source to a
    ''' destination picked from a combo (including "IT." interpreters), with record and field
    ''' separators, and it always ends with a blank row.
    ''' </summary>
    Private Sub LoadMapRulesSpPrice()

        Try
            Dim ItemConf As String = SBOForm.DataSources.UserDataSources.Item("MapRule").ValueEx
            If MapsListe.Rows.Count > 1 Then
                If clsModules.sboapp.MessageBox("Les régles de correspondances préalablement définis vont être perdues. Confirmer?", 1, "Oui", "Non") = 2 Then
                    ' On cancel the reverse checkbox is reset to the current ModeReverse, undoing
                    ' the toggle that triggered this reload.
                    SBOForm.DataSources.UserDataSources.Item("Reverse").ValueEx = IIf(ModeReverse, "Y", "N")
                    GoTo K_Exit
                End If
            End If
            Dim vDtRow As Integer

            SBOForm.Freeze(True)
            ' The checkbox decides the layout unless a loaded configuration says otherwise below.
            ModeReverse = (SBOForm.DataSources.UserDataSources.Item("Reverse").ValueEx = "Y")

            SBOForm.DataSources.UserDataSources.Item("ConfName").ValueEx = ItemConf
            If ItemConf <> "" Then Import_Tools.MappageDefinition(ImportObjectType).Load(ItemConf)
            Dim L_Config As B1_SolriTix_BaseRefLib.clsMapps = Import_Tools.MappageDefinition(ImportObjectType)
            ' A loaded configuration wins over the checkbox. If the checkbox says "N" but the
            ' configuration was saved in reverse mode, the checkbox becomes "Y" and the reverse
            ' layout is built.
            If ItemConf <> "" AndAlso IIf(L_Config.isReverseMapp, "Y", "N") <> SBOForm.DataSources.UserDataSources.Item("Reverse").ValueEx Then
                SBOForm.DataSources.UserDataSources.Item("Reverse").ValueEx = IIf(L_Config.isReverseMapp, "Y", "N")
                ModeReverse = L_Config.isReverseMapp

            End If
            If ModeReverse = False Then
                If SBOForm.Menu.Exists("IXVINOR_ADD_LINE") Then
                    SBOForm.Menu.RemoveEx("IXVINOR_ADD_LINE")
                End If
                MapsListe.DataTable.ExecuteQuery("select cast('Aucune' as varchar(20)) as ""Source"", cast('' as varchar(250))  as ""Champ destination"", " & _
                                                " cast('' as varchar(250)) as ""ZU_NAME"",  " & _
                                                " cast('-1' as varchar(250)) as ""Champ Source"", cast('' as varchar(250)) as ""Valeur"" " & IIf(clsModules.isB1HVersion, "from dummy", ""))

                MapsListe.DataTable.Rows.Clear()
                With MapsListe.DataTable
                    Dim ItemID, tagetTable As String
                    Dim iRow As Integer
                    For Each ItemID In Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU.Keys
                        tagetTable = Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU(ItemID)
                        .Rows.Add(1)
                        iRow = .Rows.Count - 1
                        .SetValue("Source", iRow, "Aucune")
                        .SetValue("Champ destination", iRow, ItemID)
                        .SetValue("Champ Source", iRow, "-1")
                    Next
                End With
            Else
                ' Reverse layout: the single constant row of this query is kept (there is no
                ' Rows.Clear) and becomes the first editable row. It starts with ';' and '=' as
                ' default record and field separators.
                Dim sqlreversecmd As String = ""
                sqlreversecmd = sqlreversecmd & "SELECT cast('Aucune' as varchar(20)) as ""Destination"",  " & _
                " cast('' as varchar(250)) as ""ZU_NAME"",  " & _
                " cast('-1' as varchar(250)) as ""Champ Source"", cast('' as varchar(250)) as ""Valeur""," & _
                " cast('-1' as nvarchar(255)) as ""Champ destination""," & _
                " cast(';' as nchar(1)) as ""Sep. Enr."" ," & _
                " cast('=' as nchar(1)) as ""Sep. Champs"" " & IIf(clsModules.isB1HVersion, "from dummy", "") & vbCrLf
                MapsListe.DataTable.ExecuteQuery(sqlreversecmd)

            End If

            ' In the normal layout the user edits only "Champ Source". In reverse mode both "Champ
            ' Source" and "Champ destination" are editable, while the label column stays
            ' read-only.
            MapsListe.Columns.Item("ZU_NAME").Visible = False
            MapsListe.Columns.Item("Valeur").Editable = False
            If Not ModeReverse Then
                MapsListe.Columns.Item("Source").Editable = False
            Else
                MapsListe.Columns.Item("Destination").Editable = False
            End If
            MapsListe.Columns.Item("Champ destination").Editable = ModeReverse
            MapsListe.Columns.Item("Champ Source").Editable = True

            MapsListe.Columns.Item("Champ Source").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            With CType(MapsListe.Columns.Item("Champ Source"), SAPbouiCOM.ComboBoxColumn)
                .DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                .ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                Dim fileSrcField As String
                Dim filesrcDesc As String
                For Each fileSrcField In Import_Tools.MappageDefinition(ImportObjectType).SourceFields.Keys
                    filesrcDesc = Import_Tools.MappageDefinition(ImportObjectType).SourceFields(fileSrcField)
                    .ValidValues.Add(fileSrcField, filesrcDesc)

                Next

            End With
            ' In reverse mode the destination combo stores the ZU names (dictionary values) and
            ' shows the target field keys, the opposite of the normal layout. Keys fixed elsewhere
            ' are removed. Price lists always drop OSPP.CardCode, and also drop OSPP.ListNum when
            ' a fixed price list is set. Business partners drop OSPP.CardCode when a fixed partner
            ' is set. ApplyMapps adds the fixed keys itself.
            If ModeReverse Then
                MapsListe.Columns.Item("Champ destination").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                With CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn)
                    .DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                    .ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                    Dim targetDesc As String
                    Dim targetField As String
                    For Each targetField In Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU.Keys
                        targetDesc = Import_Tools.MappageDefinition(ImportObjectType).CorrespondanceTargetFields_ZU(targetField)
                        .ValidValues.Add(targetDesc, targetField)
                    Next

                End With
                If ImportObjectType = enImportObjectType.ePriceList Then
                    CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn).ValidValues.Remove("OSPP.CardCode")
                    If SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn).ValidValues.Remove("OSPP.ListNum")
                ElseIf ImportObjectType = enImportObjectType.eBusinessPartner Then
                    If SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn).ValidValues.Remove("OSPP.CardCode")
                End If

                ' Interpreter destinations use the "IT." prefix. refreshEnabled unlocks the two
                ' separator columns only on such rows.
                For Each iInter As B1_SolriTix_BaseRefLib.clsInterpreteurs In B1_SolriTix_BaseRefLib.clsInterpreteurs.ListOfInterpreteur.Values
                    CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("IT." & iInter.Name, iInter.Description)
                Next
                ' "-1" is the unmapped destination; FlushMappage skips rows left at it.
                CType(MapsListe.Columns.Item("Champ destination"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("-1", "Aucun")

            End If

            Dim rs As SAPbobsCOM.Recordset = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If Not ModeReverse Then

                Dim pRow As Integer
                Dim CurrentValue As String
                ' Normal layout: each leaf row is restored from the configuration as in
                ' LoadStdMapRule. SetCellEditable receives 1-based row and column numbers here, so
                ' column 4 is "Champ Source" in the order Source, Champ destination, ZU_NAME,
                ' Champ Source, Valeur.
                For iRow As Integer = 0 To MapsListe.Rows.Count - 1
                    If MapsListe.Rows.IsLeaf(iRow) Then
                        pRow = MapsListe.GetDataTableRowIndex(iRow)
                        CurrentValue = MapsListe.DataTable.GetValue("Champ destination", pRow)

                        Dim iMapps As B1_SolriTix_BaseRefLib.clsMapps.clsMappsLines = L_Config.GetMappDefByTarget(CurrentValue)
                        If Not iMapps Is Nothing Then
                            If iMapps.SourceField <> "UDV" Then
                                MapsListe.DataTable.SetValue("Champ Source", pRow, iMapps.SourceFileColNum)
                                MapsListe.DataTable.SetValue("Source", pRow, "Fichier")
                                If iMapps.SourceFileColNum = "Concat" OrElse iMapps.SourceFileColNum = "Recod" Then
                                    MapsListe.DataTable.SetValue("Valeur", pRow, iMapps.DefaultValue)
                                End If

                            Else
                                MapsListe.DataTable.SetValue("Champ Source", pRow, "UDV")
                                MapsListe.DataTable.SetValue("Valeur", pRow, iMapps.DefaultValue)
                                MapsListe.DataTable.SetValue("Source", pRow, "Utilisateur")
                            End If
                        Else
                            MapsListe.DataTable.SetValue("Champ Source", pRow, "-1")
                            MapsListe.DataTable.SetValue("Source", pRow, "Aucune")
                            MapsListe.DataTable.SetValue("Valeur", pRow, "")
                        End If
                        MapsListe.CommonSetting.SetCellEditable(iRow + 1, 4, True)
                        ' Key fields are forced and then locked. For price lists, OSPP.CardCode is
                        ' never mapped, and OSPP.ListNum takes the fixed price list when one is
                        ' defined. For business partners, OSPP.CardCode takes the fixed card code
                        ' when one is defined.
                        If ImportObjectType = enImportObjectType.ePriceList Then
                            If CurrentValue = "OSPP.CardCode" Then
                                MapsListe.DataTable.SetValue("Champ Source", pRow, "-1")
                                MapsListe.CommonSetting.SetCellEditable(iRow + 1, 4, False)
                            End If
                            If CurrentValue = "OSPP.ListNum" AndAlso SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then
                                MapsListe.DataTable.SetValue("Champ Source", pRow, "-1")
                                MapsListe.DataTable.SetValue("Valeur", pRow, SBOForm.DataSources.UserDataSources.Item("PriceList").ValueEx)
                                MapsListe.CommonSetting.SetCellEditable(iRow + 1, 4, False)
                            End If
                        ElseIf CurrentValue = "OSPP.CardCode" AndAlso SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then
                            MapsListe.DataTable.SetValue("Champ Source", pRow, "-1")
                            MapsListe.DataTable.SetValue("Valeur", pRow, SBOForm.DataSources.UserDataSources.Item("CardCode").ValueEx)
                            MapsListe.CommonSetting.SetCellEditable(iRow + 1, 4, False)
                        End If

                    End If

                Next

            ElseIf ItemConf <> "" Then
                ' Reverse layout: each saved mapping is written into the current last row, a new
                ' row is appended, and that appended row is reset to blank. With two mappings, row
                ' 0 gets the first, row 1 the second, and row 2 stays as the empty trailing row.
                For i As Integer = 0 To L_Config.MappsCount - 1
                    Dim iMapps As B1_SolriTix_BaseRefLib.clsMapps.clsMappsLines = L_Config.GetMappDefById(i)
                    SBOForm.Freeze(False)
                    SBOForm.Freeze(True)
                    vDtRow = MapsListe.DataTable.Rows.Count - 1
                    If iMapps.SourceField = "UDV" Then
                        MapsListe.DataTable.SetValue("Champ Source", vDtRow, "UDV")
                        MapsListe.DataTable.SetValue("Valeur", vDtRow, iMapps.DefaultValue)
                        MapsListe.DataTable.Rows.Add(1)

                    Else
                        MapsListe.DataTable.SetValue("Champ Source", vDtRow, iMapps.SourceFileColNum)
                        MapsListe.DataTable.Rows.Add(1)
                        If iMapps.SourceFileColNum = "Concat" OrElse iMapps.SourceFileColNum = "Recod" Then
                            MapsListe.DataTable.SetValue("Valeur", vDtRow, iMapps.DefaultValue)

                        End If
                    End If
                    MapsListe.DataTable.SetValue("Destination", vDtRow, "")
                    MapsListe.DataTable.SetValue("ZU_NAME", vDtRow, "")
                    ' Any exception from writing the target is ignored. That row's "Destination"
                    ' then stays empty instead of "Importé".
                    Try

                        MapsListe.DataTable.SetValue("Champ destination", vDtRow, iMapps.TargetField)
                        MapsListe.DataTable.SetValue("Destination", vDtRow, "Importé")
                    Catch
                    End Try
                    MapsListe.DataTable.SetValue("Sep. Enr.", vDtRow, iMapps.RecordSeperator)
                    MapsListe.DataTable.SetValue("Sep. Champs", vDtRow, iMapps.FieldSeperator)

                    MapsListe.DataTable.SetValue("Destination", MapsListe.DataTable.Rows.Count - 1, "Aucune")
                    MapsListe.DataTable.SetValue("Champ Source", MapsListe.DataTable.Rows.Count - 1, "-1")
                    MapsListe.DataTable.SetValue("Champ destination", MapsListe.DataTable.Rows.Count - 1, "-1")


                Next
            End If

            ' Refreshes without moving focus; in reverse mode this also adds the add-line menu.
            refreshEnabled(-1)

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : LoadMapRules :" & ex.Message)
        End Try
K_Exit:
        SBOForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Validates the mapping grid and pushes it into the definition. It collects the file columns
    ''' used as sources and the target fields filled, then rewrites the definition from the grid via
    ''' FlushMappage and adds fixed key fields. It then checks the price-related key rules, warns
    ''' about unmapped file columns and finally calls Apply. It returns False when a check fails,
    ''' the user declines or an exception occurs.
    ''' </summary>
    Private Function ApplyMapps() As Boolean
        Try
            Dim ListedesChamps As New Collection
            Dim ListedesChampDest As New Collection
            Dim ListeColVal As String
            With MapsListe.DataTable
                Dim pRow As Integer
                For i As Integer = 0 To MapsListe.Rows.Count - 1
                    If ModeReverse = False Then
                        ' Only leaf rows are read, and each visible index is converted to its
                        ' data-table index.
                        If MapsListe.Rows.IsLeaf(i) Then
                            pRow = MapsListe.GetDataTableRowIndex(i)

                            Dim value_targetfield As String = .GetValue("Champ destination", pRow)
                            Dim value_sourcefield As String = .GetValue("Champ Source", pRow)
                            Dim date1 As DateTime = Now
                            If value_sourcefield <> "-1" And value_sourcefield <> "UDV" And value_sourcefield <> "Concat" And value_sourcefield <> "Recod" Then
                                If ListedesChamps.Contains(value_sourcefield) = False Then ListedesChamps.Add(value_sourcefield, value_sourcefield)
                            Else
                                If value_sourcefield = "Concat" OrElse value_sourcefield <> "Recod" Then
                                    If ListedesChamps.Contains(value_sourcefield) = False Then ListedesChamps.Add(value_sourcefield, value_sourcefield)
                                End If
                            End If

                            ' For articles, a currency source counts as a used file column unless
                            ' it is "-1" or a "DFLT :" default.
                            If ImportObjectType = enImportObjectType.eArticles Then
                                Dim sVal As String = .GetValue("Champ Source Devise", pRow)
                                If sVal <> "-1" And sVal.ToUpper.StartsWith("DFLT :") = False Then
                                    If ListedesChamps.Contains(sVal) = False Then ListedesChamps.Add(sVal, sVal)
                                End If
                                ' A target counts as filled whenever its source is anything but
                                ' "-1", including user values.
                                If value_sourcefield <> "-1" Then
                                    If ListedesChampDest.Contains(value_targetfield) = False Then ListedesChampDest.Add(value_targetfield, value_targetfield)
                                End If
                            Else
                                If value_sourcefield <> "-1" Then
                                    If ListedesChampDest.Contains(value_targetfield) = False Then ListedesChampDest.Add(value_targetfield, value_targetfield)
                                End If

                            End If
                        End If

                    Else
                        ' In the reverse layout every row is read. A row counts only once a
                        ' destination is chosen, and its source counts as a used column unless it
                        ' is a user value.
                        pRow = MapsListe.GetDataTableRowIndex(i)
                        Dim value_targetfield As String = .GetValue("Champ destination", pRow)
                        Dim value_sourcefield As String = .GetValue("Champ Source", pRow)

                        If value_targetfield <> "-1" And value_sourcefield <> "UDV" Then
                            If ListedesChamps.Contains(value_sourcefield) = False Then ListedesChamps.Add(value_sourcefield, value_sourcefield)
                        End If
                        If value_targetfield <> "-1" Then
                            If ListedesChampDest.Contains(value_targetfield) = False Then ListedesChampDest.Add(value_targetfield, value_targetfield)
                        End If

                    End If
                Next

            End With
            ' Must run before the fixed keys are added, because it clears the definition first.
            FlushMappage()
            ' With a fixed key, the key is added as a user-value mapping holding the chosen card
            ' code or price list. It is also counted as a filled target for the check below.
            If ImportObjectType = enImportObjectType.eBusinessPartner Then
                If SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then
                    Import_Tools.MappageDefinition(ImportObjectType).addMapps("OSPP.CardCode", "OSPP.CardCode", "UDV", SBOForm.DataSources.UserDataSources.Item("CardCode").ValueEx, "", Nothing, Nothing)
                    If ListedesChampDest.Contains("OSPP.CardCode") = False Then ListedesChampDest.Add("OSPP.CardCode", "OSPP.CardCode")
                End If
            End If
            If ImportObjectType = enImportObjectType.ePriceList Then
                If SBOForm.DataSources.UserDataSources.Item("DefineKey").ValueEx = "Y" Then
                    Import_Tools.MappageDefinition(ImportObjectType).addMapps("OSPP.ListNum", "OSPP.ListNum", "UDV", SBOForm.DataSources.UserDataSources.Item("PriceList").ValueEx, "", Nothing, Nothing)
                    If ListedesChampDest.Contains("OSPP.ListNum") = False Then ListedesChampDest.Add("OSPP.ListNum", "OSPP.ListNum")
                End If

            End If
            If ImportObjectType = enImportObjectType.eBusinessPartner OrElse ImportObjectType = enImportObjectType.ePriceList Then
                ' Business-partner and price-list imports need OSPP.ItemCode plus at least one of
                ' OSPP.ListNum and OSPP.CardCode. ItemCode with CardCode passes; ItemCode alone,
                ' or CardCode without ItemCode, is rejected.
                If ListedesChampDest.Contains("OSPP.ItemCode") = False OrElse _
                    ((ListedesChampDest.Contains("OSPP.ListNum") = False) AndAlso ListedesChampDest.Contains("OSPP.CardCode") = False) Then
                    clsModules.sboapp.MessageBox("Impossible de procéder à l'import. Vous devez renseigner au moins un des deux champs OSPP.ListNum, OSPP.CardCode ainsi que le champs OSPP.ItemCode", 1, "Ok")
                    Return False
                End If
            End If
            ListeColVal = ""
            ' A file column counts as mapped if its index as text was collected as a source. With
            ' four columns and sources "0" and "2", the names of columns 1 and 3 are listed and
            ' the user must confirm.
            For i As Integer = 0 To Import_Tools.ColCount - 1
                If ListedesChamps.Contains(i.ToString) = False Then
                    If ListeColVal <> "" Then ListeColVal = ListeColVal & ", "
                    ListeColVal = ListeColVal & Import_Tools.colName(i)

                End If
            Next
            If ListeColVal <> "" Then
                If clsModules.sboapp.MessageBox("Les champs du fichier ne sont pas liés : " & vbCrLf & ListeColVal & vbCrLf & "Confirmer?", 1, "Oui", "Non") = 2 Then
                    Return False
                End If
            End If
            ' Reached only after all checks pass and the user has confirmed any unmapped columns.
            Import_Tools.MappageDefinition(ImportObjectType).Apply()
            Return True

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : ApplyMapps :" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Re-applies per-row editability of the mapping grid. For the row DtRowModified it also moves
    ''' focus to the cell the user fills next; -1 refreshes without moving focus. If another form is
    ''' active, this form is selected first and the previous form is reselected at the end. In the
    ''' reverse layout it also adds the add-line menu.
    ''' </summary>
    Private Sub refreshEnabled(ByVal DtRowModified As Integer)
        Dim formname As String = clsModules.sboforms.ActiveForm.UniqueID
        If formname <> FormUID Then SBOForm.Select()

        With MapsListe
            Dim dtRow As Integer
            For i As Integer = 0 To .Rows.Count - 1
                If .Rows.IsLeaf(i) Then
                    dtRow = .GetDataTableRowIndex(i)
                    ' "Valeur" is editable only on user-value rows. It is column 5 in the normal
                    ' layout and column 4 in the reverse layout, counted 1-based as passed to
                    ' SetCellEditable.
                    If .DataTable.GetValue("Champ Source", dtRow) = "UDV" Then
                        .CommonSetting.SetCellEditable(i + 1, IIf(ModeReverse, 4, 5), True)
                    Else
                        .CommonSetting.SetCellEditable(i + 1, IIf(ModeReverse, 4, 5), False)
                    End If
                    ' Column 6, the currency source in the fixed layout, is opened for rows whose
                    ' ZU_NAME starts with "PriceList".
                    If .DataTable.GetValue("ZU_NAME", dtRow).StartsWith("PriceList") Then
                        .CommonSetting.SetCellEditable(i + 1, 6, True)
                    End If
                    ' SetCellFocus gets the visible row and 0-based columns. The normal layout
                    ' focuses "Valeur" (4) for user values and "Champ Source" (3) otherwise. The
                    ' reverse layout focuses "Valeur" (3) for user values and "Champ destination"
                    ' (4) otherwise.
                    If dtRow = DtRowModified Then
                        If ModeReverse = False Then
                            .SetCellFocus(i, IIf(.DataTable.GetValue("Champ Source", dtRow) = "UDV", 4, 3))
                        Else

                            .SetCellFocus(i, IIf(.DataTable.GetValue("Champ Source", dtRow) = "UDV", 3, IIf(ModeReverse, 4, 3)))
                        End If


                    End If
                    ' In the reverse layout the separator columns 6 and 7 are editable only on
                    ' rows whose destination is an "IT." interpreter.
                    If ImportObjectType <> enImportObjectType.eArticles AndAlso ImportObjectType <> enImportObjectType.eTradType Then
                        If ModeReverse Then
                            If .DataTable.GetValue("Champ destination", dtRow).ToString.StartsWith("IT.") Then
                                .CommonSetting.SetCellEditable(i + 1, 6, True)
                                .CommonSetting.SetCellEditable(i + 1, 7, True)
                            Else
                                .CommonSetting.SetCellEditable(i + 1, 6, False)
                                .CommonSetting.SetCellEditable(i + 1, 7, False)
                            End If


                        End If
                    End If

                End If

            Next
        End With
        ' The add-line menu is registered only once; Menu.Exists prevents a duplicate.
        If ImportObjectType <> enImportObjectType.eArticles AndAlso ModeReverse AndAlso Not SBOForm.Menu.Exists("IXVINOR_ADD_LINE") Then
            SBOForm.Menu.Add("IXVINOR_ADD_LINE", "Nouvelle correspondance", SAPbouiCOM.BoMenuType.mt_STRING)
        End If
        ' Reselects the form that was active on entry.
        If formname <> clsModules.sboforms.ActiveForm.UniqueID Then
            clsModules.sboforms.Item(formname).Select()
        End If
    End Sub
    ''' <summary>
    ''' Saves the grid under the name typed in "ConfName". An empty or blank name is refused, and an
    ''' existing name is overwritten only after confirmation. FlushMappage runs first, so the saved
    ''' definition matches the grid, including the reverse flag.
    ''' </summary>
    Private Sub SaveConfiguration()
        Try
            Dim ConfigName As String = SBOForm.DataSources.UserDataSources.Item("ConfName").ValueEx

            If ConfigName.Trim = "" Then
                clsModules.sboapp.MessageBox("Veuillez définir un nom de configuration.", 1, "Ok")
                Exit Sub
            End If
            If Import_Tools.MappageDefinition(ImportObjectType).ListOfConfiguration.Contains(ConfigName) Then
                If clsModules.sboapp.MessageBox("La configuration " & ConfigName & " éxiste déja. Mettre à jour ?", 1, "Oui", "Non") = 2 Then Exit Sub
            End If

            FlushMappage()
            Import_Tools.MappageDefinition(ImportObjectType).Save(ConfigName)
            clsModules.sboapp.MessageBox("La configuration " & ConfigName & " a été sauvegardée ", 1, "Ok")
        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : SauvConf : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the definition from the grid. It clears the definition, records ModeReverse, then
    ''' adds one mapping per leaf row whose source and destination are both set. Rows left at "-1"
    ''' on either side are skipped, such as the blank trailing row of the reverse layout.
    ''' </summary>
    Private Sub FlushMappage()
        Try
            Import_Tools.MappageDefinition(ImportObjectType).Clear()
            Import_Tools.MappageDefinition(ImportObjectType).isReverseMapp = ModeReverse
            With MapsListe
                Dim dtRow As Integer
                For i As Integer = 0 To .Rows.Count - 1
                    If .Rows.IsLeaf(i) Then
                        dtRow = .GetDataTableRowIndex(i)
                        Dim vDestVal As String
                        Dim vDestVal2 As String
                        Dim vSourceVal As String
                        Dim vValue As String
                        vDestVal = .DataTable.GetValue("Champ destination", dtRow)
                        vDestVal2 = .DataTable.GetValue("ZU_NAME", dtRow)
                        vSourceVal = .DataTable.GetValue("Champ Source", dtRow)
                        vValue = .DataTable.GetValue("Valeur", dtRow)
                        Dim vSourceDeviseVal As String = "-1"
                        Dim pSepEnr As String = Nothing
                        Dim pSepChamp As String = Nothing
                        ' The currency source is read only for articles, and the separators only
                        ' in reverse mode. Otherwise "-1" and Nothing are passed.
                        If ImportObjectType = enImportObjectType.eArticles Then
                            vSourceDeviseVal = .DataTable.GetValue("Champ Source Devise", dtRow)
                        ElseIf ModeReverse Then
                            pSepEnr = .DataTable.GetValue("Sep. Enr.", dtRow)
                            pSepChamp = .DataTable.GetValue("Sep. Champs", dtRow)
                        End If
                        Dim vSourceDesc As String
                        vSourceDesc = ""

                        If vSourceVal <> "-1" AndAlso vDestVal <> "-1" Then
                            ' Argument order: target, ZU name, source, value, currency source,
                            ' field separator, record separator.
                            Import_Tools.MappageDefinition(ImportObjectType).addMapps(vDestVal, vDestVal2, vSourceVal, vValue, vSourceDeviseVal, pSepChamp, pSepEnr)
                        End If

                    End If


                Next
            End With
        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : SauvConf : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Runs on OpenFileTrd. Shows a waiting window and opens the file dialog in the last used
    ''' folder with the last used filter. On OK it remembers the folder and filter, writes the path
    ''' into tFileName and loads the file, refreshing the grid only if the user asks. Cancelling
    ''' jumps to K_Exit, which closes the waiting window and disposes the dialog.
    ''' </summary>
    Public Sub openFile()
        Dim LoadWaiter As IXVINOR_Waiter.clsWaiter = Nothing
        Dim rep As OpenFileDialog = Nothing


        Try

            LoadWaiter = New IXVINOR_Waiter.clsWaiter
            LoadWaiter.Show("Selection du fichier à importer", "BC")
            Dim olddate As DateTime = Now
            rep = New OpenFileDialog
            rep.Title = "Sélection du fichier d'import"
            rep.InitialDirectory = clt.LocalGetSetting(clsModules.AppName, "Config", "RepertoireImport", My.Application.Info.DirectoryPath)
            rep.Filter = "Fichiers texte (*.txt)|*.txt|Fichiers csv (*.csv)|*.csv|Fichiers xml (*.xml)|*.xml"
            ' The filter index defaults to 2, the csv filter; FilterIndex is 1-based.
            rep.FilterIndex = clt.LocalGetSetting(clsModules.AppName, "Config", "ExtImport", 2)
            rep.AutoUpgradeEnabled = False
            Dim localfilepath As String
            If rep.ShowDialog() = DialogResult.OK Then
                localfilepath = rep.FileName
                Dim localext As String = localfilepath.Substring(localfilepath.LastIndexOf(".") + 1, localfilepath.Length - (localfilepath.LastIndexOf(".") + 1))

                Dim NomFichier As String = localfilepath.Substring(localfilepath.LastIndexOf("\") + 1, localfilepath.Length - (localfilepath.LastIndexOf("\") + 1))
                ' The folder is the path up to the last directory separator, so
                ' "D:\imports\items.csv" gives "D:\imports".
                clt.LocalSaveSetting(clsModules.AppName, "Config", "RepertoireImport", localfilepath.Substring(0, localfilepath.LastIndexOf(IO.Path.DirectorySeparatorChar)))
                clt.LocalSaveSetting(clsModules.AppName, "Config", "ExtImport", rep.FilterIndex)
            Else
                GoTo K_Exit
            End If
            rep.Dispose()
            SBOForm.Items.Item("tFileName").Specific.String() = localfilepath
            ' LoadFile receives True only when the user answers "Oui", but the file is loaded
            ' either way.
            LoadFile(clsModules.sboapp.MessageBox("Souhaitez-vous prévisualiser le contenu de ce fichier? ", 1, "Oui", "Non") = 1)
        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : OpenFile : " & ex.Message)
        End Try
K_Exit:
        If Not LoadWaiter Is Nothing Then LoadWaiter.Close()
        If Not rep Is Nothing Then rep.Dispose()


    End Sub
    ''' <summary>
    ''' Creates a fresh Import_Tools for the current object type, builds the file description from
    ''' the pane 1 options and loads the file through it. It returns False after showing the reason
    ''' if the user-table name is missing or the load status is anything but "OK" (compared
    ''' case-insensitively). With pRefresh, the pane 1 grid is refilled with the raw rows, read-only
    ''' and sortable.
    ''' </summary>
    Public Function LoadFile(Optional ByVal pRefresh As Boolean = True) As Boolean

        ' Articles, translations and user tables have dedicated classes. Every other type,
        ' including business partners and price lists, uses clsSPPriceForBaseRef.
        Select Case ImportObjectType
            Case enImportObjectType.eArticles
                Import_Tools = New B1_SolriTix_BaseRefLib.clsArticleForBaseRef(clsModules.AppName, clsModules.sbocomp, clsModules.ADOcnSBO, AddressOf clsModules.SetStatusBar)
            Case enImportObjectType.eTradType
                Import_Tools = New B1_SolriTix_BaseRefLib.clsTraductionForBaseRef(clsModules.AppName, clsModules.sbocomp, clsModules.ADOcnSBO, AddressOf clsModules.SetStatusBar)
            Case enImportObjectType.eUserTable
                Dim TBName As String = SBOForm.DataSources.UserDataSources.Item("UsrTbName").ValueEx
                If TBName = "" Then
                    clsModules.sboapp.MessageBox("Veuillez sélectionner la table utilisateur cible de l'import", 1, "Ok")
                    Return False
                End If
                Import_Tools = New B1_SolriTix_BaseRefLib.clsUserTableForBaseRef(TBName, clsModules.AppName, clsModules.sbocomp, clsModules.ADOcnSBO, AddressOf clsModules.SetStatusBar)
            Case Else
                Import_Tools = New B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef(clsModules.AppName, clsModules.sbocomp, clsModules.ADOcnSBO, AddressOf clsModules.SetStatusBar)
        End Select



        Dim FileInfos As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.str_FileFormat
        FileInfos.format = SBOForm.DataSources.UserDataSources.Item("FileFormat").ValueEx
        FileInfos.startdata = SBOForm.DataSources.UserDataSources.Item("StartData").ValueEx
        FileInfos.Separateur = SBOForm.DataSources.UserDataSources.Item("Separator").ValueEx
        ' The header-line question is asked only for format "0", the same format that enables
        ' separator and start line.
        If FileInfos.format = 0 Then
            FileInfos.HasColName = clsModules.sboapp.MessageBox("Le fichier contient-il le nom des colonnes sur la première ligne ?", 1, "Oui", "Non") = 1
        End If

        Dim Stat As String = Import_Tools.LoadFile(SBOForm.Items.Item("tFileName").Specific.String(), FileInfos)
        If Stat.ToUpper <> "OK" Then
            clsModules.sboapp.MessageBox(Stat, 1, "Ok")
            Return False
        End If

        If pRefresh = True Then
            SBOForm.Freeze(True)
            With ImportListe
                Import_Tools.BKFileLoad(.DataTable)
                For Each itmColumn As SAPbouiCOM.GridColumn In ImportListe.Columns
                    itmColumn.Editable = False
                    itmColumn.TitleObject.Sortable = True
                Next
            End With

            SBOForm.Freeze(False)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Fills the preview grid with the transcoded rows. On failure the library's last errors go to
    ''' the status bar and the grid is emptied. All columns are read-only except "Créer dans SAP", a
    ''' sortable checkbox shown only for articles, and "#RowNum" is hidden. Business-partner and
    ''' price-list previews are grouped one level deep, which the ZePrevisu click handler relies on.
    ''' </summary>
    Private Sub LoadPrevisu()

        Try

            SBOForm.Freeze(True)

            If Not Import_Tools.TranscoddedLoad(Preview.DataTable, True) Then
                formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : LoadPrevisu : " & Import_Tools.LastImportErrors)
                Preview.DataTable.Rows.Clear()
                GoTo K_Exit
            End If

            Dim StartDate As Date = Now
            For Each itmColumn As SAPbouiCOM.GridColumn In Preview.Columns
                itmColumn.Editable = False
                If itmColumn.UniqueID = "#RowNum" Then
                    itmColumn.Visible = False
                End If
                If itmColumn.UniqueID = "Créer dans SAP" Then
                    itmColumn.Visible = ImportObjectType = enImportObjectType.eArticles
                    itmColumn.Editable = True
                    itmColumn.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    itmColumn.TitleObject.Sortable = True
                End If
            Next
            If ImportObjectType = enImportObjectType.eBusinessPartner OrElse ImportObjectType = enImportObjectType.ePriceList Then
                Preview.CollapseLevel = 1
            End If
            ' Reports in the status bar how long the column formatting took, in seconds.
            formdll.SetStatusBarMessage(clsModules.AppName & " : Mise en forme des données effectué en " & (Now - StartDate).TotalSeconds.ToString & " secondes.", , False)

        Catch ex As Exception
            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : LoadPrevisu : " & ex.Message)
        End Try
K_Exit:
        SBOForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Runs on ImportTrd for articles, user tables and translations. It derives the import mode,
    ''' asks about simulation where offered, and builds and confirms a summary. It then switches to
    ''' pane 5 and passes the options and data table "DT_2" to Import_Tools.ImportToSAP, with
    ''' Import_NotifyAvancement as progress callback. Afterwards it closes the progress window and
    ''' returns to pane 3. If a real import failed and was not stopped, it offers to write an error
    ''' file.
    ''' </summary>
    Private Sub DoImportStd()
        Dim ImportMode As base.enImportMode
        DoStopImport = False
        Dim rs As SAPbobsCOM.Recordset = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim nomadrSpKey As String = ""
        Dim retValue As Boolean = True
        Try


            Dim ImportTitle As String

            Dim Simulate As Boolean = False
            ' Simulation is offered for articles and translations only; user tables always import
            ' without it.
            Select Case ImportObjectType
                Case enImportObjectType.eArticles, enImportObjectType.eUserTable
                    If ImportObjectType = enImportObjectType.eArticles Then
                        Simulate = clsModules.sboapp.MessageBox("Souhaitez-vous valider l'import en simulant la création des articles dans SAP? Ceci permet de s'assurer de la cohérence des données, mais le temps d'exécution en sera alongé.", 1, "Oui", "Non") = 1
                    End If
                    ' The Add/Update checkboxes give the mode: Y/Y is full, N/Y is update only,
                    ' Y/N is create only. Any other combination, such as N/N, shows a message and
                    ' stops before any confirmation.
                    If SBOForm.DataSources.UserDataSources.Item("Add").ValueEx = "Y" AndAlso SBOForm.DataSources.UserDataSources.Item("Update").ValueEx = "Y" Then
                        ImportMode = enImportMode.eFull
                    ElseIf SBOForm.DataSources.UserDataSources.Item("Add").ValueEx = "N" AndAlso SBOForm.DataSources.UserDataSources.Item("Update").ValueEx = "Y" Then
                        ImportMode = enImportMode.eModification
                    ElseIf SBOForm.DataSources.UserDataSources.Item("Add").ValueEx = "Y" AndAlso SBOForm.DataSources.UserDataSources.Item("Update").ValueEx = "N" Then
                        ImportMode = enImportMode.eCreation
                    Else
                        clsModules.sboapp.MessageBox("Veuillez définir un type d'import (Création/Mise à jour/Mixte).", 1, "Ok")
                        Exit Sub
                    End If
                Case enImportObjectType.eTradType
                    Simulate = clsModules.sboapp.MessageBox("Souhaitez-vous valider l'import en simulant la création des traductions dans SAP? Ceci permet de s'assurer de la cohérence des données, mais le temps d'exécution en sera alongé.", 1, "Oui", "Non") = 1
                    ImportMode = enImportMode.eFull
            End Select

            ' The summary lists the mode (except for translations), then either the key used for
            ' user tables or the simulation choice. For a real article import it adds a note about
            ' the "Créer dans SAP" rows.
            ImportTitle = "Vous aller lancer l'import" & IIf(pTestImport, " de test", "") & " avec les paramètres suivants : " & vbCrLf

            If ImportObjectType <> enImportObjectType.eTradType Then
                Select Case ImportMode
                    Case enImportMode.eCreation
                        ImportTitle = ImportTitle & "Création uniquement "
                    Case enImportMode.eModification
                        ImportTitle = ImportTitle & "Mise à jour uniquement "
                    Case enImportMode.eFull
                        ImportTitle = ImportTitle & "création et mise à jour "
                End Select
            End If
            If ImportObjectType = enImportObjectType.eUserTable Then
                If SBOForm.DataSources.UserDataSources.Item("UseSpKey").ValueEx = "Y" AndAlso SBOForm.DataSources.UserDataSources.Item("SpKeyName").ValueEx <> "" Then
                    nomadrSpKey = SBOForm.DataSources.UserDataSources.Item("SpKeyName").ValueEx
                    ImportTitle = ImportTitle & vbCrLf & "Le champ " & nomadrSpKey & " sera utilisé comme clé d'enregistrement. Ce champ doit être mappé. Les champs Code et Name seront gérés automatiquement."
                Else
                    ImportTitle = ImportTitle & vbCrLf & "Les champ Code et Name seront utilisé comme clé d'enregistrement. Ces champs doivent être mappés."
                End If
            Else
                If Simulate Then
                    ImportTitle = ImportTitle & "avec simulation d'import SAP "
                Else
                    ImportTitle = ImportTitle & "sans simulation d'import SAP "
                End If

            End If


            If ImportObjectType = enImportObjectType.eArticles AndAlso pTestImport = False Then
                ImportTitle = ImportTitle & vbCrLf & "Les articles cochés 'Créer dans SAP' seront importé directement dans SAP. Les articles éxistants dans SAP seront mis à jour (sauf en mode création uniquement)."
            End If
            ' Answer 2 ("Non") leaves without changing pane or starting the import.
            If clsModules.sboapp.MessageBox(ImportTitle & vbCrLf & "Confirmer?", 1, "Oui", "Non") = 2 Then Exit Sub


            SBOForm.PaneLevel = 5

            Import_Tools.ImportToSAP_IsTest = pTestImport
            Import_Tools.ImportToSAP_WithSimulation = Simulate
            Import_Tools.ImportToSAP_ImportMode = ImportMode
            ' The specific key field is passed only to the user-table class. It stays empty when
            ' not chosen, which matches the Code/Name message above.
            If ImportObjectType = enImportObjectType.eUserTable Then
                CType(Import_Tools, B1_SolriTix_BaseRefLib.clsUserTableForBaseRef).ImportToSAP_SpecificKeyField = nomadrSpKey

            End If
            Import_NotifyAvancement_Init()
            retValue = Import_Tools.ImportToSAP(SBOForm.DataSources.DataTables.Item("DT_2"), AddressOf Import_NotifyAvancement)

        Catch ex As Exception

            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : DoImport : " & ex.Message)
        End Try
        ' Runs whether ImportToSAP succeeded, returned False or threw.
        Import_NotifyAvancement_End()
        SBOForm.PaneLevel = 3

        ' A stopped import returns here. A test import skips the error-file offer below.
        If DoStopImport Then Exit Sub
        If pTestImport = False Then
            If retValue = False Then
                If clsModules.sboapp.MessageBox("Des erreurs se sont produite lors de l'import. Souhaitez-vous créer un fichier des erreurs?", 1, "Oui", "Non") = 1 Then

                    Dim saveendwait As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter
                    ' The loop repeats only on a save error the user chooses to retry. A cancelled
                    ' dialog (empty path) or a successful save ends it.
                    While True
                        Try
                            saveendwait = New IXVINOR_Waiter.clsWaiter

                            saveendwait.Show("Selection du fichier à exporter", "BC")

                            Dim localfilepath As String = ""
                            Dim rep As New SaveFileDialog
                            rep.Title = "Sauvegarde du fichier des erreurs sous..."
                            rep.InitialDirectory = clt.LocalGetSetting(clsModules.AppName, "Config", "RepertoireImport", My.Application.Info.DirectoryPath)
                            rep.Filter = "Fichiers texte (*.txt)|*.txt|Fichiers csv (*.csv)|*.csv|Fichiers xml (*.xml)|*.xml"
                            rep.FilterIndex = 2
                            rep.AutoUpgradeEnabled = False
                            If rep.ShowDialog() = DialogResult.OK Then
                                localfilepath = rep.FileName
                                Dim localext As String = localfilepath.Substring(localfilepath.LastIndexOf(".") + 1, localfilepath.Length - (localfilepath.LastIndexOf(".") + 1))
                                Dim NomFichier As String = localfilepath.Substring(localfilepath.LastIndexOf("\") + 1, localfilepath.Length - (localfilepath.LastIndexOf("\") + 1))
                                clt.LocalSaveSetting(clsModules.AppName, "Config", "RepertoireImport", localfilepath.Substring(0, localfilepath.LastIndexOf(IO.Path.DirectorySeparatorChar)))
                            End If
                            rep.Dispose()
                            saveendwait.Close()

                            ' An empty path means the dialog was cancelled.
                            If localfilepath = "" Then Exit While
                            ' The error file is generated from the preview grid's data table.
                            Import_Tools.GenereErrorFile(localfilepath, Preview.DataTable)
                            clsModules.sboapp.MessageBox("Fichier des erreurs créér ", 1, "Ok")

                        Catch ex As Exception
                            If clsModules.sboapp.MessageBox("Erreur à la sauvegarde du fichier des erreurs : " & ex.Message & vbCrLf & "Rééssayer?", 1, "Oui", "Non") = 1 Then
                                Continue While
                            Else
                                If Not saveendwait Is Nothing Then saveendwait.Close()
                            End If
                        End Try
                        Exit While
                    End While

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the progress window and starts the clock. lastInfo is set 10 seconds in the past so
    ''' the first progress call displays at once.
    ''' </summary>
    Private Sub Import_NotifyAvancement_Init()
        Import_frmWait = New IXVINOR_Waiter.clsWaiter()
        Import_frmWait.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
        StartDateGen = Now
        lastInfo = Now.AddSeconds(-10)

    End Sub
    ''' <summary>
    ''' Progress callback from ImportToSAP, ignored once the progress window is closed. Updates are
    ''' shown at most about once per second. Remaining time is the average seconds per record so far
    ''' times the records left: 50 of 200 done after 25 s gives 0.5 s × 150 = 75 s, shown as
    ''' 00:01:15 and 25 %.
    ''' </summary>
    Public Sub Import_NotifyAvancement(ByVal pCurrentrecord As Integer, ByVal pTotalRecord As Integer, ByVal pCurrentItem As String)
        If Not Import_frmWait Is Nothing Then

            If lastInfo.AddSeconds(1) < Now() Then
                Dim Minute, Second As Integer
                Dim Hour As Integer
                Dim NbRecRestant As Integer = pTotalRecord - pCurrentrecord
                Dim SecondeRestante As Double = (((Now - StartDateGen).TotalSeconds / pCurrentrecord) * NbRecRestant)
                ' Hours and then minutes are truncated off in turn, leaving the remainder in
                ' seconds.
                Hour = Math.Truncate(SecondeRestante / 3600)
                SecondeRestante = SecondeRestante - (Hour * 3600)
                Minute = Math.Truncate(SecondeRestante / 60)
                SecondeRestante = SecondeRestante - (Minute * 60)

                Import_frmWait.SetMessage(Math.Round((pCurrentrecord / pTotalRecord) * 100, 0).ToString & " % - " & pCurrentItem & vbCrLf & "Temps restant estimé : " & Format(Hour, "0#") & ":" & Format(Minute, "0#") & ":" & Format(SecondeRestante, "0#") & " (" & pCurrentrecord.ToString & "/" & pTotalRecord.ToString & ")")
                lastInfo = Now
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clearing the reference makes later progress calls do nothing.
    ''' </summary>
    Private Sub Import_NotifyAvancement_End()
        If Not Import_frmWait Is Nothing Then
            Import_frmWait.Close()
            Import_frmWait = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Runs on ImportTrd for business partners and price lists. It follows the same flow as
    ''' DoImportStd, but uses the delete-old-prices options instead of an import mode and returns to
    ''' pane 4. The options are saved per object type only once the import is confirmed, and are
    ''' read back when pane 4 is reached.
    ''' </summary>
    Private Sub DoImportPrice()
        Dim retValue As Boolean = True
        DoStopImport = False
        Dim rs As SAPbobsCOM.Recordset = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try


            Dim Simulate As Boolean = clsModules.sboapp.MessageBox("Souhaitez-vous valider l'import en simulant la création des prix dans SAP? Ceci permet de s'assurer de la cohérence des données, mais le temps d'exécution en sera alongé.", 1, "Oui", "Non") = 1
            Dim ImportTitle As String = "Vous aller lancer l'import avec les paramètres suivants : " & vbCrLf
            Dim RemoveOldPer As Boolean = False
            Dim RemoveOldQte As Boolean = False
            ' "DelPer" removes both period and quantity prices. "DelQte" alone removes quantity
            ' prices only.
            If SBOForm.DataSources.UserDataSources.Item("DelPer").ValueEx = "Y" Then
                ImportTitle = ImportTitle & "Les anciens prix par qte et par périodes seronts supprimés"
                RemoveOldPer = True
                RemoveOldQte = True
            ElseIf SBOForm.DataSources.UserDataSources.Item("DelQte").ValueEx = "Y" Then
                RemoveOldQte = True
                ImportTitle = ImportTitle & "Les anciens prix par quantités seronts supprimés"
            End If
            If Simulate Then
                ImportTitle = ImportTitle & "avec simulation d'import SAP "
            Else
                ImportTitle = ImportTitle & "sans simulation d'import SAP "
            End If

            If pTestImport = False Then
                ImportTitle = ImportTitle & vbCrLf & "Les prix des articles existants dans SAP seront importés directement dans SAP "
            End If
            If clsModules.sboapp.MessageBox(ImportTitle & vbCrLf & "Confirmer?", 1, "Oui", "Non") = 2 Then Exit Sub

            clt.LocalSaveSetting(clsModules.AppName, "Import" & ImportObjectType.ToString, "DelPer", SBOForm.DataSources.UserDataSources.Item("DelPer").ValueEx)
            clt.LocalSaveSetting(clsModules.AppName, "Import" & ImportObjectType.ToString, "DelQte", SBOForm.DataSources.UserDataSources.Item("DelQte").ValueEx)
            SBOForm.PaneLevel = 5


            Import_Tools.ImportToSAP_IsTest = pTestImport
            Import_Tools.ImportToSAP_WithSimulation = Simulate
            ' The removal options exist only on the price class, hence the cast. LoadFile creates
            ' that class for both of these types.
            CType(Import_Tools, B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef).ImportToSAP_RemoveOldPer = RemoveOldPer
            CType(Import_Tools, B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef).ImportToSAP_RemoveOldQte = RemoveOldQte
            Import_NotifyAvancement_Init()

            retValue = Import_Tools.ImportToSAP(SBOForm.DataSources.DataTables.Item("DT_2"), AddressOf Import_NotifyAvancement)

        Catch ex As Exception

            formdll.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : DoImport : " & ex.Message)
        End Try
        Import_NotifyAvancement_End()
        ' Returns to the pane the price import was launched from.
        SBOForm.PaneLevel = 4
        If DoStopImport Then Exit Sub
        If pTestImport = False Then
            If retValue = False Then
                If clsModules.sboapp.MessageBox("Des erreurs se sont produite lors de l'import. Souhaitez-vous créer un fichier des erreurs?", 1, "Oui", "Non") = 1 Then

                    Dim saveendwait As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter
                    While True
                        Try
                            saveendwait = New IXVINOR_Waiter.clsWaiter

                            saveendwait.Show("Selection du fichier à exporter", "BC")

                            Dim localfilepath As String = ""
                            Dim rep As New SaveFileDialog
                            rep.Title = "Sauvegarde du fichier des erreurs sous..."
                            rep.InitialDirectory = clt.LocalGetSetting(clsModules.AppName, "Config", "RepertoireImport", My.Application.Info.DirectoryPath)
                            rep.Filter = "Fichiers texte (*.txt)|*.txt|Fichiers csv (*.csv)|*.csv|Fichiers xml (*.xml)|*.xml"
                            ' Unlike DoImportStd, this dialog starts with the last used filter and
                            ' saves the chosen filter back.
                            rep.FilterIndex = clt.LocalGetSetting(clsModules.AppName, "Config", "ExtImport", 2)
                            rep.AutoUpgradeEnabled = False
                            If rep.ShowDialog() = DialogResult.OK Then
                                localfilepath = rep.FileName
                                Dim localext As String = localfilepath.Substring(localfilepath.LastIndexOf(".") + 1, localfilepath.Length - (localfilepath.LastIndexOf(".") + 1))
                                Dim NomFichier As String = localfilepath.Substring(localfilepath.LastIndexOf("\") + 1, localfilepath.Length - (localfilepath.LastIndexOf("\") + 1))
                                clt.LocalSaveSetting(clsModules.AppName, "Config", "ExtImport", rep.FilterIndex)
                                clt.LocalSaveSetting(clsModules.AppName, "Config", "RepertoireImport", localfilepath.Substring(0, localfilepath.LastIndexOf(IO.Path.DirectorySeparatorChar)))
                            End If
                            rep.Dispose()
                            saveendwait.Close()

                            If localfilepath = "" Then Exit While
                            Import_Tools.GenereErrorFile(localfilepath, Preview.DataTable)
                            clsModules.sboapp.MessageBox("Fichier des erreurs créér ", 1, "Ok")

                        Catch ex As Exception
                            If clsModules.sboapp.MessageBox("Erreur à la sauvegarde du fichier des erreurs : " & ex.Message & vbCrLf & "Rééssayer?", 1, "Oui", "Non") = 1 Then
                                Continue While
                            Else
                                If Not saveendwait Is Nothing Then saveendwait.Close()
                            End If
                        End Try
                        Exit While
                    End While

                End If
            End If
        End If
    End Sub
End Class
