' Adds a line-update tool to SAP Business One document forms. CheckInstall creates the user table
' @SYMETIX_DIMAJ_DOCL, which lists for each form type the line columns that may be edited, and
' LoadFilter registers the UI events the handlers need. When a document is loaded, a per-form
' context-menu entry is added; right-click enables it only in OK mode and when a configured column
' exists, and choosing it calls LoadDatas for the active form. The tool form's validate button, or
' closing it with changes, runs SaveDatas. SaveDatas compares grid values with the database,
' writes the differences through the DI API or raw SQL, can copy them recursively to target and
' base documents with UpdateTargets and UpdateBases, runs the check queries, and commits or rolls
' back once. ColTableVente and ColTableAchat are shared maps that decide which tables the
' propagation searches.
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools

Partial Public Class clsUpdateLinesDocs
    Inherits MG2S_SBOClass.clsExtensionBase


    Private Shared MG2S_UpdateZU As Integer = 0

    ''' <summary>
    ''' Shared by all instances: maps the three-letter sales table suffixes to display labels. It is
    ''' filled the first time SaveDatas or UpdateBases finds it empty. UpdateTargets and UpdateBases
    ''' build the names key &amp; "1" and "O" &amp; key from its keys, so propagation only searches
    ''' tables of the same family.
    ''' </summary>
    Private Shared ColTableVente As New Hashtable
    ''' <summary>
    ''' Purchase counterpart of ColTableVente, filled at the same moment; PQT is added only when the
    ''' company version check passes.
    ''' </summary>
    Private Shared ColTableAchat As New Hashtable

#Region "Initialisation (CheckInstall, LoadFilter)"

    Public Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Dim res As Integer
        Dim UDTe As SAPbobsCOM.UserTablesMD
        Dim UDFe As SAPbobsCOM.UserFieldsMD
        Try
            'Table : SYMETIX_DIMAJ_DOCL
            If Not MG2S_SBOClass.SBOTools.UDTExists("SYMETIX_DIMAJ_DOCL") Then
                ' The metadata COM object is released explicitly once Add succeeds; on failure the
                ' function returns before reaching the release.
                UDTe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                UDTe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDTe.TableDescription = "Zones modifiable (Ligne Doc)"
                ' A plain user table with no object attached; rows are identified by Code and
                ' Name, and Code is reused later as the grid column name in SaveDatas.
                UDTe.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                res = UDTe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création Table SYMETIX_DIMAJ_DOCL"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDTe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDTe)
                Modif = True
            End If


            'Champ : FormType
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "FormType") Then
                ' Form type of the document this row applies to, compared with the form's TypeEx
                ' on right-click and with ParentTyp in SaveDatas.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "FormType"
                UDFe.Description = "Type formulaire"
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFe.Size = 20

                ' These valid values are read back by DefineRightClick_AndDataLoadFilter through
                ' GetFieldValidValues, so the list decides which document forms send right-click
                ' and data-load events to this add-on.
                UDFe.ValidValues.Value = "149" : UDFe.ValidValues.Description = "Devis client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "139" : UDFe.ValidValues.Description = "Commande client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "140" : UDFe.ValidValues.Description = "BL client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "180" : UDFe.ValidValues.Description = "Retour client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "133" : UDFe.ValidValues.Description = "Facture client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "179" : UDFe.ValidValues.Description = "Avoir client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "60091" : UDFe.ValidValues.Description = "Facture de prépaiement client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "65308" : UDFe.ValidValues.Description = "Demande d'acompte client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "65300" : UDFe.ValidValues.Description = "Facture d'acompte client" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "540000988" : UDFe.ValidValues.Description = "Appel d'offre" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "142" : UDFe.ValidValues.Description = "Commande fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "143" : UDFe.ValidValues.Description = "BL fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "182" : UDFe.ValidValues.Description = "Retour fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "141" : UDFe.ValidValues.Description = "Facture fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "181" : UDFe.ValidValues.Description = "Avoir fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "60092" : UDFe.ValidValues.Description = "Facture de prépaiement four." : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "65309" : UDFe.ValidValues.Description = "Demande d'acompte fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "65301" : UDFe.ValidValues.Description = "Facture d'acompte fournisseur" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "940" : UDFe.ValidValues.Description = "Transfert de stock" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "721" : UDFe.ValidValues.Description = "Entrée de Stock" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "720" : UDFe.ValidValues.Description = "Sortie de Stock"


                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ FormType"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If

            'Champ : SQL_FieldName
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "SQL_FieldName") Then
                ' Holds either a UDF alias without the "U_" prefix, matched against CUFD.AliasID,
                ' or, when DI_PropName is filled, the name of a native line column.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "SQL_FieldName"
                UDFe.Description = "Nom du champ SQL"
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFe.Size = 50

                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ SQL_FieldName"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If


            'Champ : DI_PropName
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "DI_PropName") Then
                ' Name of a Document_Lines property, set through reflection in SaveDatas. A
                ' non-empty value moves the row from UDF handling to native-column handling, both
                ' in right-click checks and in SaveDatas.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "DI_PropName"
                UDFe.Description = "Nom propriété DI API"
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFe.Size = 50

                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ SQL_FieldName"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If


            'Champ : FieldDescr
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "FieldDescr") Then
                ' Display label of the editable field, up to 100 characters.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "FieldDescr"
                UDFe.Description = "Nom d'affichage"
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFe.Size = 100

                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ FieldDescr"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If

            'Champ : SQL_Check
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "SQL_CHECK") Then
                ' Memo query run after a line is updated. $[DocEntry], $[LineNum] and $[User] are
                ' substituted first, and any row it returns cancels the whole save, showing that
                ' row's first column as the error.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "SQL_CHECK"
                UDFe.Description = "Requête SQL de controle"
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Memo

                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ SQL_CHECK"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If

            'Champ : UPDZU_CLOSEDLINE
            If Not MG2S_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "UPDZU_CLOSEDLINE") Then
                ' Mandatory one-character Y/N flag; rows created without a value default to Y.
                UDFe = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UDFe.TableName = "SYMETIX_DIMAJ_DOCL"
                UDFe.Name = "UPDZU_CLOSEDLINE"
                UDFe.Description = "Auth. MAJ ZU ligne fermé"
                UDFe.Size = 1
                UDFe.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFe.ValidValues.Value = "Y" : UDFe.ValidValues.Description = "Oui" : UDFe.ValidValues.Add()
                UDFe.ValidValues.Value = "N" : UDFe.ValidValues.Description = "Non"
                UDFe.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                UDFe.DefaultValue = "Y"

                res = UDFe.Add()
                If res <> 0 Then
                    LastErrorCode = res
                    LastErrorDesc = sbocomp.GetLastErrorDescription
                    LasrErrorSource = "Création champ UPDZU_CLOSEDLINE"
                    CheckInstall = False
                    Exit Function
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UDFe) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFe)
                Modif = True
            End If

            Dim Cpy As SAPbobsCOM.Company = Nothing

            Using DI As New MG2S_SBOClass.SBOTools.DI.BusinessObjectManager(Cpy)
                Dim rs As SAPbobsCOM.Recordset
                rs = DI.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The copy runs only while the new table has no rows at all, so once configured it
                ' never copies again and cannot insert a Code twice.
                rs.DoQuery("SELECT 1 from ""@SYMETIX_DIMAJ_DOCL"" ")
                If rs.EoF AndAlso MG2S_SBOClass.SBOTools.UDTExists("MG2S_MAJ_ZUFORM") Then
                    rs.DoQuery("SELECT 1 from ""@MG2S_MAJ_ZUFORM"" ")
                    If rs.EoF Then
                    Else
                        ' U_ZUNAME feeds U_SQL_FieldName, and U_DI_PropName stays empty, so copied
                        ' rows are handled as UDF rows in SaveDatas.
                        rs.DoQuery("INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (""Code"", ""Name"", ""U_FormType"", ""U_SQL_FieldName"", ""U_SQL_CHECK"") " & vbCrLf &
                        "SELECT ""Code"", ""Name"", ""U_FormType"", ""U_ZUNAME"", ""U_SQL_CHECK"" from ""@MG2S_MAJ_ZUFORM""")
                    End If
                End If
            End Using
        Catch ex As System.Exception
            ' Any exception, including a failed migration query, is reported with code -1 and
            ' makes CheckInstall return False.
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Extends the application-wide UI event filter instead of replacing it. Each of the four event
    ''' types, right-click, item pressed, data load and form close, has its existing entry extended
    ''' or, if absent, a new entry added, and the whole set is then applied with SetFilter. With
    ''' filters active, events for form types that are not listed are not delivered to the handlers
    ''' below.
    ''' </summary>
    Public Overrides Function LoadFilter() As Boolean
        Try
            Dim bIsRightClickInFilters As Boolean = False
            Dim bIsLoadDataInFilters As Boolean = False
            ' bIsFormLoadInFilters records whether an item-pressed entry was found, not a
            ' form-load entry.
            Dim bIsFormLoadInFilters As Boolean = False
            Dim bIsFormCloseInFilters As Boolean = False

            Dim filters As SAPbouiCOM.EventFilters = sboapp.GetFilter()
            For Each filter As SAPbouiCOM.EventFilter In filters
                Select Case filter.EventType
                    Case SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                        DefineRightClick_AndDataLoadFilter(filter)
                        bIsRightClickInFilters = True
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        DefineItemPressedFilter(filter)
                        bIsFormLoadInFilters = True
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                        DefineRightClick_AndDataLoadFilter(filter)
                        bIsLoadDataInFilters = True
                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                        DefineFormCloseFilter(filter)
                        bIsFormCloseInFilters = True
                End Select
            Next
            Dim filter2 As SAPbouiCOM.EventFilter
            ' These additions run after the loop so that types already present were extended in
            ' place and are not added a second time.
            If Not bIsLoadDataInFilters Then
                filter2 = filters.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD)
                DefineRightClick_AndDataLoadFilter(filter2)
            End If
            If Not bIsRightClickInFilters Then
                filter2 = filters.Add(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK)
                DefineRightClick_AndDataLoadFilter(filter2)
            End If
            If Not bIsFormLoadInFilters Then
                filter2 = filters.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED)
                DefineItemPressedFilter(filter2)
            End If
            If Not bIsFormCloseInFilters Then
                filter2 = filters.Add(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE)
                DefineFormCloseFilter(filter2)
            End If

            ' Changes to the collection from GetFilter take effect once it is passed back here.
            sboapp.SetFilter(filters)

        Catch ex As System.Exception
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Collects the form types already on the filter, then adds each FormType valid value of the
    ''' configuration table that is not yet there. Calling LoadFilter repeatedly therefore adds no
    ''' duplicate entries. Data-load events create the menu entry, and right-click events enable it.
    ''' </summary>
    Private Sub DefineRightClick_AndDataLoadFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim AddedFormTypes As New Hashtable
        For i As Integer = 0 To filter.Count - 1
            AddedFormTypes.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        Dim sbb As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        ' The returned recordset has the valid value in its first column, one row per entry
        ' defined in CheckInstall.
        Dim rc As SAPbobsCOM.Recordset = sbb.GetFieldValidValues("@SYMETIX_DIMAJ_DOCL", "U_FormType")
        Do Until rc.EoF
            If AddedFormTypes.Contains(rc.Fields.Item(0).Value.ToString) Then
            Else
                filter.AddEx(rc.Fields.Item(0).Value.ToString)
            End If
            rc.MoveNext()
        Loop

    End Sub

    ''' <summary>
    ''' Only the tool form itself needs item-pressed events: its validate button is handled in
    ''' SBOapp_ItemEvent, while document forms are reached through right-click and data load.
    ''' </summary>
    Private Sub DefineItemPressedFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim AddedFormTypes As New Hashtable
        For i As Integer = 0 To filter.Count - 1
            AddedFormTypes.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        If AddedFormTypes.Contains("SYMETIX_frmupdl") Then
        Else
            filter.AddEx("SYMETIX_frmupdl")
        End If
    End Sub
    ''' <summary>
    ''' Form-close events are needed only for the tool form, where SBOapp_ItemEvent offers to save
    ''' before closing.
    ''' </summary>
    Private Sub DefineFormCloseFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim AddedFormTypes As New Hashtable
        For i As Integer = 0 To filter.Count - 1
            AddedFormTypes.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        If AddedFormTypes.Contains("SYMETIX_frmupdl") Then
        Else
            filter.AddEx("SYMETIX_frmupdl")
        End If
    End Sub

#End Region

#Region "Gestion des évenements"

    ''' <summary>
    ''' Acts only on the tool form and only before the action. On close, the user is asked whether
    ''' to save only when the form is in update mode. Answering No (button 2), or having no changes,
    ''' just saves the form layout. Answering Yes runs SaveDatas with pForceUpdate set, so the user
    ''' is not asked to confirm again, and a failed save cancels the close.
    ''' </summary>
    Public Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles sboapp.ItemEvent
        Try
            If pEvent.FormTypeEx <> "SYMETIX_frmupdl" Then Exit Sub
            If pEvent.BeforeAction Then
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    ' OrElse short-circuits, so the message box is shown only when the form is in
                    ' update mode.
                    If sboforms.Item(pEvent.FormUID).Mode <> SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse sboapp.MessageBox("Souhaitez-vous sauvegarder les modifications?", 1, "Oui", "Non") = 2 Then
                        MG2S_SBOClass.SBOTools.FormSaveSettings(My.Application.Info.ProductName, pFormUID, True)
                    Else
                        If Not SaveDatas(pFormUID, True) Then
                            pBubbleEvent = False
                            Exit Sub
                        End If
                    End If
                    sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                End If

                ' In update mode the press is always cancelled after SaveDatas, so the button's
                ' standard action never runs. A successful save moves the form to OK mode; a
                ' failed one leaves it in update mode so the user can retry. In OK mode the press
                ' goes through unchanged.
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1" Then
                    'Button valider
                    If sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        If SaveDatas(pFormUID) Then
                            sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                        End If
                        pBubbleEvent = False
                        Exit Sub
                    End If
                End If
            End If

        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SBOapp_ItemEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether this form's entry "SYMETIX_UPD_LINES-&lt;FormUID&gt;" is enabled. UDF rows
    ''' of the form type are checked against CUFD first, and native-column rows through
    ''' ADOTools.ColumnExists only if no UDF matched. Both checks look at INV1 whatever the document
    ''' type. The entry is enabled only in OK mode, and after the right-click it is disabled again.
    ''' </summary>
    Public Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean) Handles sboapp.RightClickEvent
        Try
            ' Forms without a menu collection have no entry to toggle.
            If sboforms.Item(pevent.FormUID) Is Nothing Then Exit Sub
            If sboforms.Item(pevent.FormUID).Menu Is Nothing Then Exit Sub
            If pevent.BeforeAction Then
                Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim rs2 As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim colOK As Boolean = False
                rs.DoQuery("Select ""U_SQL_FieldName"" from ""@SYMETIX_DIMAJ_DOCL"" where ""U_FormType""='" & sboforms.Item(pevent.FormUID).TypeEx & "' and COALESCE(""U_DI_PropName"",'')=''")
                Do While Not rs.EoF
                    ' The alias is compared with LIKE, so a configured name containing % or _
                    ' works as a pattern; AliasID has no "U_" prefix, which matches the join in
                    ' SaveDatas.
                    rs2.DoQuery("Select 1 from CUFD where ""TableID""='INV1' and ""AliasID"" like ('" & StrClean(rs.Fields.Item(0).Value.ToString()) & "')")
                    If Not rs2.EoF Then
                        colOK = True
                        Exit Do
                    End If
                    rs.MoveNext()
                Loop
                If Not colOK Then
                    rs.DoQuery("Select ""U_SQL_FieldName"" from ""@SYMETIX_DIMAJ_DOCL"" where ""U_FormType""='" & sboforms.Item(pevent.FormUID).TypeEx & "' and COALESCE(""U_DI_PropName"",'')<>''")
                    Do While Not rs.EoF
                        If ADOTools.ColumnExists(adocnSBO, sbocomp.CompanyDB, "INV1", rs.Fields.Item(0).Value.ToString(), sbocomp.DbServerType) Then
                            colOK = True
                            Exit Do
                        End If
                        rs.MoveNext()
                    Loop
                End If

                ' Example: a sales order with one configured UDF alias present on INV1 gets an
                ' enabled entry in OK mode, but a disabled one while it is in update or add mode.
                If colOK AndAlso sboforms.Item(pevent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    MG2S_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES-" & pevent.FormUID, True)
                Else
                    MG2S_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES-" & pevent.FormUID, False)
                End If
            Else
                'Désactive le menu
                If sboforms.Item(pevent.FormUID) IsNot Nothing Then
                    MG2S_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES-" & pevent.FormUID, False)
                End If
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.RightClickEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' After a document finishes loading, adds the tool's entry to that form's menu and disables it
    ''' at once. The UID ends with the FormUID so each open form has its own entry, and
    ''' SBOapp_RightClickEvent later decides whether it is enabled.
    ''' </summary>
    Public Sub SBOapp_FormDataEvent(ByRef pevent As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean) Handles sboapp.FormDataEvent
        Try
            If Not pevent.BeforeAction AndAlso pevent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
                MG2S_SBOClass.SBOTools.UI.Menus.Add(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES-" & pevent.FormUID, "Outil de mise à jour des lignes", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False)
                MG2S_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES-" & pevent.FormUID, False)
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SBOapp_FormDataEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    Public Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean) Handles sboapp.MenuEvent
        Try
            ' Any entry starting with the prefix matches, whatever its FormUID suffix. LoadDatas
            ' receives the active form, not the suffix, and the event is cancelled after opening
            ' the tool.
            If pEvent.BeforeAction AndAlso pEvent.MenuUID.StartsWith("SYMETIX_UPD_LINES") Then
                LoadDatas(sboforms.ActiveForm.UniqueID)
                bubbleEvent = False
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.RightClickEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#End Region


#Region "Gestion des données"

    ''' <summary>
    ''' Writes the tool grid's edits back to the document lines. It reads the configuration, finds
    ''' the document by number, and compares each grid cell with the stored value through a SELECT.
    ''' Differences are written through a DI Documents object when UseDIAPI is "Y", otherwise
    ''' through raw UPDATE statements, with optional propagation to target and base documents. All
    ''' writes, propagation and SQL_CHECK queries run between StartTransaction and a single commit
    ''' or rollback. It returns True when the save succeeded or nothing changed, and False on
    ''' cancellation or any failure.
    ''' </summary>
    Private Function SaveDatas(pformUID As String, Optional pForceUpdate As Boolean = False) As Boolean
        Try
            'Récupération des informations du formulaire
            Dim UpdDocTable As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("TableName").ValueEx
            ' ParentTyp is a form type matched against U_FormType, not a table name.
            Dim UpdDocTypeBY As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentTyp").ValueEx
            Dim IsDI As Boolean = sboforms.Item(pformUID).DataSources.UserDataSources.Item("UseDIAPI").ValueEx = "Y" 'Cas du RDR
            ' The grid's DataTable has one column per configuration Code plus a "LineNum" column.
            Dim oGrid As SAPbouiCOM.Grid = sboforms.Item(pformUID).Items.Item("5").Specific

            ' Both maps are cleared before being filled because Hashtable.Add throws on an
            ' existing key.
            If ColTableVente.Count = 0 Then
                ColTableVente.Clear() : ColTableAchat.Clear()
                ColTableVente.Add("QUT", "Devis client")
                ColTableVente.Add("RDR", "Commande client")
                ColTableVente.Add("DLN", "BL client")
                ColTableVente.Add("RDN", "Retour client")
                ColTableVente.Add("INV", "Facture client")
                ColTableVente.Add("RIN", "Avoir client")
                ' Below this company version PQT is left out, so propagation never searches PQT1.
                If sbocomp.Version > 881000 Then
                    ColTableAchat.Add("PQT", "Appel d'offre")
                End If
                ColTableAchat.Add("POR", "Commande fournisseur")
                ColTableAchat.Add("PDN", "BL fournisseur")
                ColTableAchat.Add("RPD", "Retour fournisseur")
                ColTableAchat.Add("PCH", "Facture fournisseur")
                ColTableAchat.Add("RPC", "Avoir fournisseur")
            End If

            Dim flgModifTargets, flgModifBases As Boolean
            flgModifTargets = False : flgModifBases = False

            ' The checkbox states are stored per document table before the confirmation, so they
            ' are kept even if the user then answers No.
            LocalSaveSetting(My.Application.Info.ProductName & "-UpdDocLines", UpdDocTable, "UpdateTarget", sboforms.Item(pformUID).DataSources.UserDataSources.Item("chTarget").ValueEx)
            LocalSaveSetting(My.Application.Info.ProductName & "-UpdDocLines", UpdDocTable, "UpdateBase", sboforms.Item(pformUID).DataSources.UserDataSources.Item("chBases").ValueEx)

            ' For tables outside both maps, the propagation flags stay False even when ticked,
            ' since UpdateTargets and UpdateBases would find no table family for them.
            If ColTableVente.ContainsKey(UpdDocTable) OrElse ColTableAchat.ContainsKey(UpdDocTable) Then
                flgModifTargets = sboforms.Item(pformUID).DataSources.UserDataSources.Item("chTarget").ValueEx = "Y"
                flgModifBases = sboforms.Item(pformUID).DataSources.UserDataSources.Item("chBases").ValueEx = "Y"
            End If

            Dim msg As String = "Confirmez vous la mise à jour ?"
            ' Example: with both boxes ticked the text ends "documents de base et les documents
            ' cibles."; with targets only it ends "documents cibles."; with bases only it ends
            ' "documents de base ".
            If flgModifBases OrElse flgModifTargets Then
                msg &= vbCrLf & "Les ZU seront également modifiées dans les documents"
                If flgModifBases Then
                    msg &= " de base "
                    If flgModifTargets Then
                        msg &= "et les documents cibles."
                    End If
                Else
                    msg &= " cibles."
                End If
            End If

            ' pForceUpdate skips this prompt, as used from the close handler after the user has
            ' already agreed. Answer 2 (Non) returns False before anything is written.
            If Not pForceUpdate AndAlso sboapp.MessageBox(msg, 1, "Oui", "Non") = 2 Then Return False

            ' Filled by UpdateBases with integer keys 0, 1, 2… in insertion order; the final
            ' report reads it by those indexes.
            Dim hashAborded As New Hashtable
            'Tableau de retour des éléments non traitables...

            Dim rs As SAPbobsCOM.Recordset

            rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            'Pour mettre a jour le commentaire de la matrice....
            sboapp.SendKeys("{TAB}")

            ' UDF rows: the case-insensitive join with CUFD on INV1 supplies the type and
            ' description, and rows whose alias is not on INV1 drop out silently. Example: Code
            ' "7" with alias "Ref" makes grid column "7" map to database column "U_Ref".
            rs.DoQuery("Select  T2.""AliasID"", T2.""TypeID"",T1.""U_SQL_CHECK"", T2.""Descr"", T1.""Code""  from ""@SYMETIX_DIMAJ_DOCL"" T1 inner join CUFD T2 on UPPER(T1.""U_SQL_FieldName"") = UPPER(T2.""AliasID"") and ""TableID""='INV1' where T1.""U_FormType""='" & UpdDocTypeBY & "' and COALESCE(T1.""U_DI_PropName"",'')='' ")

            Dim HashFieldName As New Hashtable 'Clé = AilasID, Valeur = Nom dans la matrice 
            Dim HashFieldType As New Hashtable 'Clé = Nom dans INV1 (U_...), Valeur = "TypeID" U S M Q D 
            Dim HashFieldDesc As New Hashtable 'Description (et nom UDF) : UD pour les champs
            Do Until rs.EoF
                ' Hashtable.Add throws on a repeated key, so two configuration rows with the same
                ' alias make the save fail through the outer Catch.
                HashFieldName.Add(rs.Fields.Item(4).Value.ToString, "U_" & rs.Fields.Item(0).Value.ToString)
                HashFieldType.Add("U_" & rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                ' Only fields with a SQL_CHECK get an entry; its key "Descr (U_alias)" becomes the
                ' label in check error messages.
                If rs.Fields.Item(2).Value.ToString <> "" Then HashFieldDesc.Add(rs.Fields.Item(3).Value.ToString & " (U_" + rs.Fields.Item(0).Value.ToString + ")", rs.Fields.Item(2).Value.ToString)
                rs.MoveNext()
            Loop

            Dim IsCustomField As Boolean = False
            Dim HashDIPropName As New Hashtable 'Clé = Nom Alias (Matrice), Valeur = Nom lié API DI

            ' Native-column rows: their type is "AUTO", so the SQL literal format is chosen later
            ' from the grid value's runtime type, and HashDIPropName records which Document_Lines
            ' property receives the value.
            rs.DoQuery("Select T1.""U_SQL_FieldName"" , T1.""U_DI_PropName"", T1.""U_SQL_CHECK"", T1.""Code""  from ""@SYMETIX_DIMAJ_DOCL"" T1 where T1.""U_FormType""='" & UpdDocTypeBY & "' and COALESCE(T1.""U_DI_PropName"",'')<>'' ")
            Do Until rs.EoF
                IsCustomField = True
                HashFieldName.Add(rs.Fields.Item(3).Value.ToString, rs.Fields.Item(0).Value.ToString)
                HashFieldType.Add(rs.Fields.Item(0).Value.ToString, "AUTO")
                HashDIPropName.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                If rs.Fields.Item(2).Value.ToString <> "" Then HashFieldDesc.Add(rs.Fields.Item(1).Value.ToString & " (" & rs.Fields.Item(0).Value.ToString & ")", rs.Fields.Item(2).Value.ToString)
                rs.MoveNext()
            Loop

            ' CLng on a non-numeric document number throws, which the outer Catch reports; DocNum
            ' is compared unquoted.
            rs.DoQuery("Select ""ObjType"", ""DocEntry"" from ""O" & UpdDocTable & """ where ""DocNum""=" + CLng(sboforms.Item(pformUID).Items.Item("tDocNum").Specific.String).ToString)

            If rs.EoF Then
                sboapp.MessageBox("Document introuvable", 1, "Ok")
                Return False
            End If

            Dim DocKey As Integer = CInt(rs.Fields.Item(1).Value)
            ' The header's ObjType value becomes the business object type passed to
            ' GetBusinessObject below.
            Dim DocTyp As Integer = CInt(rs.Fields.Item(0).Value)

            Dim oDOc As SAPbobsCOM.Documents = Nothing
            Dim oHashVisOrder As New Generic.Dictionary(Of Integer, Integer)
            Dim DIPropInfo As New Generic.Dictionary(Of String, System.Reflection.PropertyInfo)
            Dim DIPropType As System.Reflection.PropertyInfo

            'Si UseDI, Chargement document concerné....
            If IsDI Then
                oDOc = sbocomp.GetBusinessObject(DocTyp)
                If Not oDOc.GetByKey(DocKey) Then
                    sboapp.MessageBox("Impossible d'ouvrir le document : " & sbocomp.GetLastErrorDescription(), 1, "Ok")
                    Return False
                End If
                ' SetCurrentLine takes a position, not a LineNum, so this maps each LineNum to its
                ' index. Example: LineNums 0, 2, 3 give indexes 0, 1, 2, and grid LineNum 2
                ' selects index 1.
                For i As Integer = 0 To oDOc.Lines.Count - 1
                    oDOc.Lines.SetCurrentLine(i)
                    oHashVisOrder.Add(oDOc.Lines.LineNum, i)
                Next
                'Vérifie que la propriété existe bien, ou bloque l'enregistrement des données (Pas de rafraichish du document)
                For Each key As String In HashDIPropName.Keys
                    Try
                        ' Every property name is resolved before any value changes, so a wrong
                        ' DI_PropName stops the save with no write. GetProperty returns Nothing
                        ' when the property is absent, which is turned into an exception to reach
                        ' the same message.
                        DIPropType = oDOc.Lines.GetType().GetProperty(HashDIPropName(key))
                        If DIPropType Is Nothing Then Throw New System.MissingMemberException(CStr(HashDIPropName(key)))
                        DIPropInfo.Add(key, DIPropType)
                    Catch ex As Exception
                        sboapp.MessageBox("Impossible de retrouver la propriété nommée " & HashDIPropName(key) & " dans Document_Lines. Veuillez vérifier les paramètres.", 1, "Ok")
                        Return False
                    End Try
                Next
            End If


            'Itération dans la matrice !!
            '############################

            'Tableau des données à changer (MAJ Base ou Target RAW SQL) : Clé = N° de ligne
            Dim hashRAWSQL As New Generic.Dictionary(Of Integer, Generic.Dictionary(Of String, String))
            ' hashRAWSQL keeps, per line, the formatted SQL literal of each changed field and is
            ' used for propagation in both modes. hashDI keeps, per line, the complete UPDATE
            ' statement used only when the DI API is off.
            Dim hashDI As New Generic.Dictionary(Of Integer, Generic.Dictionary(Of String, String))

            Dim NeedUPD As Boolean = False
            Dim tempKey As String

            For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1

                'Données récupérées dans la matrice
                Dim hashIN As New Hashtable
                ' Keys of hashIN are database column names, and values are the raw grid values
                ' read through the configuration Code column names.
                For Each ColKey As String In HashFieldName.Keys
                    tempKey = HashFieldName(ColKey)
                    hashIN.Add(tempKey, oGrid.DataTable.GetValue(ColKey, i))
                Next
                Dim LineNum As Integer = CInt(oGrid.DataTable.GetValue("LineNum", i))

                If IsDI Then
                    ' Positions the DI line before any of its fields is set; a LineNum missing
                    ' from the document throws and aborts the save.
                    oDOc.Lines.SetCurrentLine(oHashVisOrder(LineNum))
                End If
                ' Dictionary.Add throws if the grid holds two rows with the same LineNum.
                hashRAWSQL.Add(LineNum, New Generic.Dictionary(Of String, String))
                hashDI.Add(LineNum, New Generic.Dictionary(Of String, String))

                'Recherche des modifs.... et application
                Dim SQLReq As String
                Dim Value As Object, FieldWhere, fType As String
                For Each key As String In hashIN.Keys
                    ' The field counts as changed when no row exists where the stored value equals
                    ' the grid value.
                    SQLReq = "Select 1 from """ & UpdDocTable & "1"" where ""DocEntry""='" & DocKey.ToString & "' and ""LineNum""=" & LineNum.ToString & " and "
                    Value = hashIN.Item(key)
                    fType = ""
                    FieldWhere = """" + key + """"
                    ' HashFieldType holds the CUFD TypeID for UDFs and "AUTO" for native columns.
                    Select Case HashFieldType(key)
                        Case "D"
                            'Cast ds une chaine SQL de format ANSI Date ex '20130101'
                            fType = "'" & Date2Str(Value) & "'"
                        Case "B"
                            'Ici pas de formatage de la formule à cause du sens RAW SQL -> RAW SQL
                            fType = "'" & ValClean(Value) & "'"
                        Case "AUTO"
                            Select Case Value.GetType.ToString
                                Case "System.Double", "System.Decimal"
                                    fType = "'" & ValClean(Value) & "'"
                                Case "System.DateTime"
                                    fType = "'" & Date2Str(Value) & "'"
                                Case Else
                                    FieldWhere = "CAST(""" + key + """ AS NVARCHAR(4000))"
                                    fType = "'" & StrClean(Value.ToString) & "'"
                            End Select
                        Case Else
                            ' Text comparison is done as NVARCHAR, with NULL turned into '': a
                            ' stored NULL and an empty grid cell give '' = '', a row is found, and
                            ' no update happens.
                            FieldWhere = "COALESCE(CAST(""" + key + """ AS NVARCHAR(4000)),'')"
                            fType = "'" & StrClean(Value.ToString) & "'"
                    End Select
                    rs.DoQuery(SQLReq & FieldWhere & " = " & fType)
                    If rs.EoF Then
                        'Si pas d'égalité, c'est donc que c'est à mettre à jour....
                        NeedUPD = True
                        ' The literal is recorded in DI mode too, so propagation and the per-line
                        ' checks work whichever write path is used.
                        hashRAWSQL(LineNum).Add(key, fType)
                        If IsDI Then
                            If HashDIPropName.ContainsKey(key) Then
                                ' Values are only set on the in-memory line here; nothing reaches
                                ' the database until oDOc.Update inside the transaction.
                                DIPropInfo(key).SetValue(oDOc.Lines, Value, Nothing)
                            Else
                                oDOc.Lines.UserFields.Fields.Item(key).Value = Value
                            End If
                        Else
                            ' Each changed field gets its own UPDATE statement; the statements run
                            ' later inside the transaction.
                            hashDI(LineNum).Add(key, "Update """ & UpdDocTable & "1"" set """ & key & """=" & fType & " where  ""DocEntry""='" & DocKey.ToString & "' and ""LineNum""=" & LineNum.ToString)
                        End If
                    End If
                Next

            Next

            ' When no cell differs, nothing is written and no transaction starts, yet True is
            ' still returned so the tool form goes back to OK mode.
            If NeedUPD Then 'Au moins 1 ligne a changé.
                StartTransaction()
                If IsDI Then
                    ' A non-zero Update result is an SAP error: its description and code are shown
                    ' and the transaction is rolled back.
                    If oDOc.Update <> 0 Then
                        sboapp.MessageBox("Echec lors de la mise à jour du document : " & sbocomp.GetLastErrorDescription() & "(#" & sbocomp.GetLastErrorCode & ")", 1, "Ok")
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        Return False
                    End If
                Else
                    'MAJ de la base si c'est l'option sélectionnée....
                    For Each ligKey As Integer In hashDI.Keys
                        For Each key As String In hashDI(ligKey).Keys
                            rs.DoQuery(hashDI(ligKey).Item(key))
                        Next

                    Next
                End If

                ' hashRAWSQL has an entry for every grid row, so the checks below run for
                ' unchanged lines as well; only UDF fields, not DI property columns, are
                ' propagated.
                For Each ligKey As Integer In hashRAWSQL.Keys
                    For Each key As String In hashRAWSQL(ligKey).Keys
                        If Not HashDIPropName.ContainsKey(key) Then
                            If flgModifTargets Then
                                UpdateTargets(UpdDocTable, key, hashRAWSQL(ligKey)(key), DocKey.ToString, CStr(ligKey))
                            End If
                            If flgModifBases Then UpdateBases(UpdDocTable, key, hashRAWSQL(ligKey)(key), DocKey.ToString, CStr(ligKey), hashAborded)
                        End If
                    Next

                    'Vérification des ZU.
                    Dim msgError, tSQLcheck As String
                    Dim ZUCheckError As Boolean
                    msgError = "Erreur lors de la mise à jour (Ligne " & ligKey.ToString & ")"
                    ZUCheckError = False
                    For Each ssActionDesc As String In HashFieldDesc.Keys
                        tSQLcheck = CStr(HashFieldDesc.Item(ssActionDesc))
                        tSQLcheck = tSQLcheck.Replace("$[DocEntry]", DocKey.ToString).Replace("$[LineNum]", ligKey.ToString).Replace("$[User]", sbocomp.UserSignature.ToString)
                        'Vérification du U_SQL_CHECK
                        rs.DoQuery(tSQLcheck)
                        ' Every check of the line runs and all its errors are joined into one
                        ' message, but the first failing line stops the save and rolls back every
                        ' line.
                        If Not rs.EoF Then
                            msgError &= vbCrLf & "Zone """ & ssActionDesc & """ : " & rs.Fields.Item(0).Value.ToString
                            ZUCheckError = True
                        End If
                    Next
                    If ZUCheckError Then
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        sboapp.MessageBox(msgError, 1, "Ok")
                        Return False
                    End If

                Next

                ' The commit is reached only after all lines have passed their checks.
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                'Fin sauvegarde reussie
                If flgModifBases AndAlso hashAborded.Count > 0 Then
                    Dim msg2 As String = "Les lignes de documents suivantes n'ont pas été mise à jour en raison d'un écart de quantité entre le document de base et le document cible. Pour mettre a jour ces documents, vous devrez le faire manuellement sur ces derniers : "
                    For i As Integer = 0 To hashAborded.Count - 1
                        msg2 &= vbCrLf & hashAborded(i).ToString
                    Next
                    sboapp.MessageBox(msg2, 1, "Ok")
                Else
                    sboapp.StatusBar.SetText("Mise à jour des lignes effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                End If

                'Redistribution de la mise à jour au formulaire parent....
                If MG2S_SBOClass.SBOTools.FormExists(sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentUID").ValueEx) Then
                    Dim fParent As SAPbouiCOM.Form
                    fParent = sboforms.Item(sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentUID").ValueEx)
                    If fParent.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        fParent.Freeze(True)
                        Try
                            fParent.Select()
                            sboapp.ActivateMenuItem("1281")
                            fParent.Items.Item("8").Specific.Value = sboforms.Item(pformUID).Items.Item("tDocNum").Specific.String
                            fParent.Items.Item("1").Click()
                        Catch ex As Exception

                        End Try
                        sboforms.Item(pformUID).Select()
                        fParent.Freeze(False)
                    End If
                End If
            Else
                sboapp.StatusBar.SetText("Mise à jour des lignes abandonnée : Aucune modifications.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

            End If

            Return True
        Catch ex As Exception
            ' Rolls back only if a transaction was started, since failures before NeedUPD happen
            ' outside one.
            If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SaveDatas : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies one field's new literal to every line copied from the given line, then recurses
    ''' through each of them. Example: RDR line (DocEntry 10, LineNum 0) → DLN lines whose BaseType
    ''' is that line's ObjType, with BaseEntry 10 and BaseLine 0 → INV lines based on those DLN
    ''' lines. Only tables in the same map are searched, and recursion stops when no line refers
    ''' back. The maps must already be filled, which SaveDatas does before calling it.
    ''' </summary>
    Private Sub UpdateTargets(BaseTableName As String, FieldName As String, fieldValue As String, BaseKey As String, BaseLine As String)
        Dim CurrentTable, CurrentEntry, CurrentLine, strSQL As String
        Dim rsTarget As SAPbobsCOM.Recordset
        Dim hashTable As Hashtable

        If ColTableVente.ContainsKey(BaseTableName) Then
            hashTable = ColTableVente
        ElseIf ColTableAchat.ContainsKey(BaseTableName) Then
            hashTable = ColTableAchat
        Else
            Exit Sub
        End If

        rsTarget = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim rsUPD As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Recherche du Y avoir sur les Targets (= Y Base)
        rsTarget.DoQuery("Select ""ObjType"", ""DocEntry"", ""LineNum"" from """ & BaseTableName & "1"" where ""DocEntry""='" + BaseKey + "' and ""LineNum""=" + BaseLine)

        'Construction d'un UNION
        If rsTarget.EoF Then Exit Sub

        strSQL = ""
        For Each ssKey As String In hashTable.Keys
            If strSQL <> "" Then strSQL &= " Union "
            ' One SELECT per table of the family, joined with UNION; the first column carries the
            ' table suffix so each result row says which line table to update.
            strSQL &= " select '" & ssKey & "', ""DocEntry"", ""LineNum"" from " & ssKey & "1 where ""BaseType""=" + rsTarget.Fields.Item(0).Value.ToString + " and ""BaseEntry""=" + rsTarget.Fields.Item(1).Value.ToString + " and ""BaseLine""=" + rsTarget.Fields.Item(2).Value.ToString
        Next
        rsTarget.DoQuery(strSQL)

        If rsTarget.EoF Then Exit Sub

        Do Until rsTarget.EoF
            CurrentTable = rsTarget.Fields.Item(0).Value.ToString
            CurrentEntry = rsTarget.Fields.Item(1).Value.ToString
            CurrentLine = rsTarget.Fields.Item(2).Value.ToString


            'MAJ dans TABLE_LIGNE(CurrentEntry) la valeur de Fieldname suivant le type donnée.....

            rsUPD.DoQuery("Update """ & CurrentTable & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" + CurrentEntry + "' and ""LineNum""=" + CurrentLine)

            'Appel récursif pour MAJ des lignes de document cible.
            UpdateTargets(CurrentTable, FieldName, fieldValue, CurrentEntry, CurrentLine)

            rsTarget.MoveNext()
        Loop

    End Sub

    ''' <summary>
    ''' Walks backwards from a line to the lines it was copied from. A base line is updated, and
    ''' recursed into, only when its Quantity equals the current line's Quantity exactly. Otherwise
    ''' it is recorded once in Aborded as "label n° DocNum(Ligne n)". Example: a delivery line for 5
    ''' based on an order line for 10 leaves the order line unchanged and reports it instead.
    ''' </summary>
    Private Sub UpdateBases(TargetTableName As String, FieldName As String, fieldValue As String, TargetKey As String, TargetLine As String, ByRef Aborded As Hashtable)

        If ColTableVente.Count = 0 Then
            ColTableVente.Clear() : ColTableAchat.Clear()
            ColTableVente.Add("QUT", "Devis client")
            ColTableVente.Add("RDR", "Commande client")
            ColTableVente.Add("DLN", "BL client")
            ColTableVente.Add("RDN", "Retour client")
            ColTableVente.Add("INV", "Facture client")
            ColTableVente.Add("RIN", "Avoir client")
            If sbocomp.Version > 881000 Then
                ColTableAchat.Add("PQT", "Appel d'offre")
            End If
            ColTableAchat.Add("POR", "Commande fournisseur")
            ColTableAchat.Add("PDN", "BL fournisseur")
            ColTableAchat.Add("RPD", "Retour fournisseur")
            ColTableAchat.Add("PCH", "Facture fournisseur")
            ColTableAchat.Add("RPC", "Avoir fournisseur")
        End If

        Dim CurrentTable, CurrentEntry, CurrentLine, strSQL As String
        Dim previousTargetQuantity, BaseQuantity As Double
        Dim rsTarget, rsBase As SAPbobsCOM.Recordset
        Dim hashTable As Hashtable

        If ColTableVente.ContainsKey(TargetTableName) Then
            hashTable = ColTableVente
        ElseIf ColTableAchat.ContainsKey(TargetTableName) Then
            hashTable = ColTableAchat
        Else
            Exit Sub
        End If

        rsBase = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rsTarget = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Recherche du Y avoir sur les Targets (= Y Base)
        rsBase.DoQuery("Select ""BaseType"", ""BaseEntry"", ""BaseLine"", ""Quantity"" from " & TargetTableName & "1 where ""DocEntry""='" + TargetKey + "' and ""LineNum""=" + TargetLine)

        'Construction d'un UNION
        If rsBase.EoF Then Exit Sub

        strSQL = ""
        ' The starting line's quantity is read before rsBase is reused for the UNION query, which
        ' replaces its rows.
        previousTargetQuantity = CDbl(rsBase.Fields.Item(3).Value)

        For Each ssKey As String In hashTable.Keys
            If strSQL <> "" Then strSQL &= " Union "
            ' Base lines are found by their own ObjType, DocEntry and LineNum; VisOrder+1 gives
            ' the 1-based line number shown to the user.
            strSQL &= " select '" & ssKey & "', ""DocEntry"", ""LineNum"", ""Quantity"", ""VisOrder""+1 as ""VisualLine"" from """ & ssKey & "1"" where ""ObjType""=" + rsBase.Fields.Item(0).Value.ToString + " and ""DocEntry""=" + rsBase.Fields.Item(1).Value.ToString + " and ""LineNum""=" + rsBase.Fields.Item(2).Value.ToString
        Next
        rsBase.DoQuery(strSQL)

        If rsBase.EoF Then Exit Sub

        Dim BaseVisualLine As String

        Do Until rsBase.EoF
            CurrentTable = rsBase.Fields.Item(0).Value.ToString
            CurrentEntry = rsBase.Fields.Item(1).Value.ToString
            CurrentLine = rsBase.Fields.Item(2).Value.ToString
            BaseQuantity = CDbl(rsBase.Fields.Item(3).Value)
            BaseVisualLine = rsBase.Fields.Item(4).Value.ToString

            'MAJ dans TABLE_LIGNE(CurrentEntry) la valeur de Fieldname suivant le type donnée.....

            If BaseQuantity = previousTargetQuantity Then
                ' Recursion continues only through lines that were actually updated, so a quantity
                ' mismatch also stops propagation to that line's own bases.
                rsTarget.DoQuery("Update """ & CurrentTable & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" + CurrentEntry + "' and ""LineNum""=" + CurrentLine)

                'Appel récursif pour MAJ des lignes de document de Base.
                UpdateBases(CurrentTable, FieldName, fieldValue, CurrentEntry, CurrentLine, Aborded)
            Else
                'Doc abandonné car écart de quantité entre base et target
                'Récupération du numéro de document....
                rsTarget.DoQuery("Select ""DocNum"" from O" & CurrentTable & " where ""DocEntry""='" + CurrentEntry + "'")
                If Not rsBase.EoF Then
                    Dim msg As String = hashTable(CurrentTable) & " n° " & rsTarget.Fields.Item(0).Value.ToString & "(Ligne " & BaseVisualLine & ")"
                    ' Using Aborded.Count as the key gives sequential integer keys, and
                    ' ContainsValue keeps the same document line from being listed twice when
                    ' several paths reach it.
                    If Not Aborded.ContainsValue(msg) Then Aborded.Add(Aborded.Count, msg)
                End If
            End If
            rsBase.MoveNext()
        Loop

    End Sub

#End Region


End Class
