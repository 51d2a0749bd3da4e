' Lets the user pick lines of a saved purchase quotation (OPQT/PQT1), optionally replace each
' line's item with a unit conversion factor, and then carry the quotation's purchase prices and
' freight into the sales quotations linked to those lines. Form_Load checks the quotation named on
' the calling form, records its DocEntry and history counter, and builds this window. LoadSelect
' decides through ReplaceItems whether item swaps are allowed, then fills the grid. Grid events
' call LoadItemsData and refreshConversion to fill the new item's units and the conversion for
' each row. Pressing bUpdate starts DoValidation on a worker thread, which locks the documents,
' marks the chosen lines, calls UpdateGenericItems for swaps, writes per-stock-unit price and
' freight on the purchase lines, copies them to the linked quotations through PurchaseInfos, and
' ends with UpdateDocuments.
Imports System.Threading
Imports IXVINOR_Waiter
Imports MG2S_ClassLib
Imports MG2S_SBOClass
Imports B1_SolriTix_BaseRefLib

''' <summary>
''' Handler for one selection window. Each instance has its own ParentDocKey, grid and worker
''' thread. TypeCount is shared, so every window gets a distinct UID.
''' </summary>
Public Class ModuleAchat_frmLineAchat
    Inherits clsSBOForms


    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' DocEntry of the purchase quotation, kept as text because it is concatenated straight into
    ''' the SQL of nearly every query. Form_Load sets it and every later step reads it.
    ''' </summary>
    Private ParentDocKey As String
    ''' <summary>
    ''' Highest ADOC history instance of the quotation when the window opened. DoValidation reruns
    ''' the same query and refuses to write if the value has changed since.
    ''' </summary>
    Private LogInstanceLoaded As Integer

    ''' <summary>
    ''' Shared across instances and only ever incremented, so window UIDs run IXVINOR_FSelL0,
    ''' IXVINOR_FSelL1 and so on, and two open windows never share one.
    ''' </summary>
    Private Shared TypeCount As Integer = 0

    ''' <summary>
    ''' The ZeGrid grid of this window. Its DataTable holds the visible columns and also the hidden
    ''' Old/New unit columns, which refreshConversion and DoValidation read by name.
    ''' </summary>
    Private ZeGridLines As SAPbouiCOM.Grid
    ''' <summary>
    ''' Stays True unless LoadSelect finds a linked sales quotation with a closed line or with
    ''' linked-purchase rows. It decides whether the new code and designation columns are editable
    ''' and whether DoValidation calls UpdateGenericItems.
    ''' </summary>
    Private ReplaceItems As Boolean = True

    ''' <summary>
    ''' Target of the last right click in the Nouveau code column: grid row, purchase line number
    ''' and DocEntry. All three are reset to -1 on every right click and set only when the click
    ''' lands on a data row of that column.
    ''' </summary>
    Public LastRow As Integer = -1
    Public LastDoc As Integer = -1
    Public LastLine As Integer = -1
    Private openingPick As Boolean = False

    ''' <summary>
    ''' Worker thread that runs DoValidation. Form_BeforeItemEvent checks it so the window cannot be
    ''' closed while an update is running.
    ''' </summary>
    Private TrdUpdate As Thread
    ''' <summary>
    ''' Set True by DoValidation only after every quotation has been saved, just before it closes
    ''' the window. It lets that close through and skips re-enabling the controls at the end of
    ''' DoValidation.
    ''' </summary>
    Private endUpdate As Boolean = False


    ''' <summary>
    ''' Checks the source quotation and then builds the window. Item 8 of the calling form is read
    ''' as the quotation's DocNum. The method exits with a message when no quotation has that
    ''' number, when the calling form is not in OK mode, or when no line has a non-zero quantity.
    ''' Otherwise it loads the window, fixes the item choose-from-list and fills the grid through
    ''' LoadSelect.
    ''' </summary>
    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")


        Try

            Dim XmlDoc As New Xml.XmlDocument
            Dim Fresult As String = CStr(sboforms.Item(pformUid).Items.Item("8").Specific.[String])

            Dim PriceForm As SAPbobsCOM.Recordset
            PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
            ' The DocNum is text typed on another form, so it passes through StrClean before going
            ' into the SQL. The DocEntry from this row becomes ParentDocKey for the rest of the
            ' class.
            PriceForm.DoQuery("Select ""DocStatus"", ""CANCELED"", ""DocEntry"" from OPQT where ""DocNum""='" & StrClean(Fresult, False) & "' ")
            ' OK mode means the calling form has no unsaved change, so the values read from the
            ' database match what the user sees there.
            If PriceForm.EoF OrElse sboforms.Item(pformUid).Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                sboapp.MessageBox("Impossible de mettre à jour les prix. Le document n'est pas sauvegardé.", 1, "Ok", "", "")
                Exit Sub
            ElseIf PriceForm.Fields.Item(0).Value.ToString = "C" OrElse PriceForm.Fields.Item(1).Value.ToString = "Y" Then
                sboapp.MessageBox("Impossible de mettre à jour les prix. Le document est cloturé ou annulé.", 1, "Ok", "", "")

            End If

            ParentDocKey = PriceForm.Fields.Item(2).Value.ToString
            ' Snapshot of the history counter for this DocEntry. DoValidation runs the exact same
            ' query before writing and stops if the number differs.
            PriceForm.DoQuery("Select Max(""LogInstanc"") FROM ADOC where ""ObjType""='540000006' and ""DocEntry""='" & ParentDocKey & "' ")
            If Not PriceForm.EoF Then LogInstanceLoaded = CInt(PriceForm.Fields.Item(0).Value)

            ' Used only as a presence test: if every line has zero quantity, no window is built.
            ' LoadSelect reloads the grid with its own query, so the columns named here are not
            ' used.
            PriceForm.DoQuery("Select ""LineNum"" , 'Y' as ""Mettre à jour"", ""VisOrder""+1 as ""Ligne"", ""ItemCode"" as ""Code"", ""Dscription"" ""Désignation"", ""Quantity"" ""Qte"", ""Price"" ""Prix unitaire"", ""Currency"" ""Devise"", cast('' as varchar(100)) ""Nouveau code"",  cast('' as varchar(250)) ""Nouvelle désignation"" from PQT1 where ""DocEntry""='" & ParentDocKey & "' and ""Quantity""<>0")
            If PriceForm.EoF Then
                sboapp.MessageBox("Aucune ligne à mettre à jour.", 1, "Ok", "", "")
                Exit Sub
            End If

            ' The UID is made unique before the .srf XML is loaded, because the form definition's
            ' uid attribute is overwritten with it below.
            FormUID = "IXVINOR_FSelL" & TypeCount.ToString()
            TypeCount += 1

            ' The window definition is read from ModuleAchat_frmLineAchat.srf in the application
            ' folder and loaded with any saved settings for AppName.
            XmlDoc.Load(AppPath(True) & "ModuleAchat_frmLineAchat.srf")
            XmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOForm = MG2S_SBOClass.SBOTools.LoadFormWithSettings(AppName, XmlDoc, "")
            SBOForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
            SBOForm.DataSources.UserDataSources.Item("DocNum").ValueEx = Fresult
            ZeGridLines = SBOForm.Items.Item("ZeGrid").Specific


            Dim Conds As SAPbouiCOM.Conditions
            Dim Cond As SAPbouiCOM.Condition

            ' Limits the CFL_Art item choose-from-list with two conditions, SellItem = Y and
            ' PrchseItem = Y. A replacement item is written both on the purchase quotation and on
            ' the linked sales quotations.
            Conds = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

            Cond = Conds.Add
            Cond.Alias = "SellItem"
            Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            Cond.CondVal = "Y"
            Cond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE

            Cond = Conds.Add
            Cond.Alias = "PrchseItem"
            Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            Cond.CondVal = "Y"

            SBOForm.ChooseFromLists.Item("CFL_Art").SetConditions(Conds)

            ' The form stays frozen while LoadSelect fills the grid. The unfreeze after the Try
            ' runs even when loading throws, provided the form was created.
            SBOForm.Freeze(True)
            LoadSelect()

        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("Erreur au chargement de la fenetre de sélection : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

        If Not SBOForm Is Nothing Then SBOForm.Freeze(False)

    End Sub
    Private Sub LoadSelect()
        Try

            Dim RSt, RStmp As SAPbobsCOM.Recordset

            RSt = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
            RStmp = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
            RSt.DoQuery("Select V.""DocNum"" as ""Devis"" from PQT1  
Left Join ( 
Select V.""U_MG2S_IDLine"" ,OQUT.""DocNum"", Case Min(CASE when OQUT.""CANCELED""='Y' then 0 else  
						CASE When T0.""LineStatus"" = 'C' OR OQUT.""DocStatus"" ='C' then 1 else 
							CASE When T0.""LineType"" = 'A' then 2 else 3 end  
						end 
					end) when 0 then 'Annulé' when 1 then 'Cloturé' when 2 then 'Alternatif' else 'En cours' end  ""Statut"" 
from OQUT  
inner join ""MG2S_DVTC_vwAchatLiesDevis""(0) T0 on T0.""DocEntry""=OQUT.""DocEntry""
Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry""  as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode""       
inner join ""@MG2S_LINKS""  T2 on T2.""U_LineID_Vte""=T0.""U_MG2S_IDLine""  
Inner join (Select T0.""U_MG2S_IDLine"", T0.""DocEntry""  from PQT1 T0  
Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry"" as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode"" 
WHERE T0.""DocEntry""='" & ParentDocKey & "' )  V  
on V.""U_MG2S_IDLine""=T2.""U_LineID_Ach"" group by V.""U_MG2S_IDLine"",OQUT.""DocNum"")V on V.""U_MG2S_IDLine"" = PQT1.""U_MG2S_IDLine""   
where ""DocEntry""='" & ParentDocKey & "' and ""Quantity""<>0 ")

            While Not RSt.EoF
                ' One hit is enough to leave the loop. Partial closure is checked first and shown
                ' in a blocking message box. The linked-purchase check that follows only writes to
                ' the status bar.
                RStmp.DoQuery("Select 1 from QUT1 INNER JOIN OQUT On QUT1.""DocEntry""=OQUT.""DocEntry"" where OQUT.""DocNum""='" & StrClean(RSt.Fields.Item(0).Value.ToString, False) & "' and QUT1.""LineStatus""='C'")
                If Not RStmp.EoF Then
                    sboapp.MessageBox("Attention. Le devis n°" & RSt.Fields.Item(0).Value.ToString & " est partiellement cloturé. Il ne sera pas possible de modifier les articles lors de la mise à jour.", 1, "Ok", "", "")
                    ReplaceItems = False
                    Exit While
                End If
                RStmp.DoQuery("Select 1 from QUT1 INNER JOIN OQUT On QUT1.""DocEntry""=OQUT.""DocEntry"" where OQUT.""DocNum""='" & StrClean(RSt.Fields.Item(0).Value.ToString, False) & "' and exists (Select 1 from ""@MG2S_DVTC_LACHL"" where ""U_DocEntry""=QUT1.""DocEntry"" and ""U_BaseLineNum""=QUT1.""U_MG2S_DVTC_IDLAL"" ) ")
                If Not RStmp.EoF Then
                    MG2S_SBOClass.SBOTools.SetStatusBarMessage("Le devis n°" & RSt.Fields.Item(0).Value.ToString & " contient des achats liés, il ne sera pas possible de modifier les articles lors de la mise à jour.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                    ReplaceItems = False
                    Exit While
                End If

                RSt.MoveNext()
            End While


            With ZeGridLines.DataTable

                ' Loads only open lines with a non-zero quantity, ordered by the third column,
                ' Ligne (visible order plus one). Statut is the smallest rank among the matched
                ' sales lines of each quotation: 0 cancelled, 1 closed, 2 alternative, 3 in
                ' progress. A quotation with one closed line and one open line therefore gives
                ' min(1, 3) = 1, Cloturé. A purchase line linked to two quotations appears as two
                ' grid rows with the same LineNum.
                .ExecuteQuery("Select PQT1.""LineNum"" , 'Y' as ""Mettre à jour"",  
""VisOrder""+1 as ""Ligne"", PQT1.""ItemCode"" as ""Code"", ""Dscription"" ""Désignation"",V.""DocNum"" as ""Devis"", V.""Statut"",  
 PQT1.""Quantity"" ""Qte"", PQT1.""NumPerMsr"" ,Case when PQT1.""UomEntry""=-1 then PQT1.""unitMsr"" else T0.""UomCode"" end As ""OldPurUnit"", 
Case when  COALESCE(OITM.""IUoMEntry"", -1)=-1 then 'N' else 'Y' end As ""OldGereUM"", 
Case when  COALESCE(OITM.""IUoMEntry"", -1)=-1 then COALESCE(OITM.""InvntryUom"",'(Aucune)') else T1.""UomCode"" end As ""OldStockUnit"", 
cast('' as varchar(100)) ""Nouveau code"",  cast('' as varchar(250)) ""Nouvelle désignation"" , 
cast('' as varchar(100)) ""NewPurUnit"",  cast('' as varchar(250)) ""NewStockUnit"" , 
'N' ""NewGereUM"", 
cast('I' as varchar(100)) ""Convertir"", cast('' as varchar(100)) ""Nouv. Unité"",  cast(null as numeric(19,6)) ""Conversion"" , Case when  COALESCE(OITM.""IUoMEntry"", -1)=-1 then COALESCE(OITM.""InvntryUom"",'(Aucune)') else T1.""UomCode"" end ""Anc. Unité""  
from PQT1  
INNER JOIN OITM ON OITM.""ItemCode"" = PQT1.""ItemCode"" 
LEFT JOIN OUOM T0 ON  PQT1.""UomEntry"" = T0.""UomEntry"" 
LEFT JOIN OUOM T1 ON  COALESCE(OITM.""IUoMEntry"", -1) = T1.""UomEntry"" 
Left Join ( 
Select V.""U_MG2S_IDLine"" ,OQUT.""DocNum"", Case Min(CASE when OQUT.""CANCELED""='Y' then 0 else  
						CASE When T0.""LineStatus"" = 'C' OR OQUT.""DocStatus"" ='C' then 1 else 
							CASE When T0.""LineType"" = 'A' then 2 else 3 end  
						end 
					end) when 0 then 'Annulé' when 1 then 'Cloturé' when 2 then 'Alternatif' else 'En cours' end  ""Statut"" 
from OQUT  
inner join ""MG2S_DVTC_vwAchatLiesDevis""(0) T0 on T0.""DocEntry""=OQUT.""DocEntry""
Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry"" as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode""       
inner join ""@MG2S_LINKS""  T2 on T2.""U_LineID_Vte""=T0.""U_MG2S_IDLine""  
Inner join (Select T0.""U_MG2S_IDLine"", T0.""DocEntry""  from PQT1 T0  
Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry""  as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode"" 
WHERE T0.""DocEntry""='" & ParentDocKey & "' )  V  
on V.""U_MG2S_IDLine"" =T2.""U_LineID_Ach"" group by V.""U_MG2S_IDLine"" ,OQUT.""DocNum"")V on V.""U_MG2S_IDLine"" = PQT1.""U_MG2S_IDLine""   
where PQT1.""DocEntry""='" & ParentDocKey & "' and PQT1.""Quantity""<>0 and PQT1.""LineStatus""='O' ORDER BY 3 ")

                ' Columns whose UniqueID starts with Nouve (Nouveau code and Nouvelle désignation,
                ' but not Nouv. Unité) are editable only when ReplaceItems is True. Among the
                ' others, helper columns are hidden, Mettre à jour becomes a checkbox, Convertir
                ' becomes a P/I combo, Conversion keeps its default editability, and the rest are
                ' read-only.
                For i As Integer = 0 To ZeGridLines.Columns.Count - 1
                    Dim ZeColumn As SAPbouiCOM.GridColumn = ZeGridLines.Columns.Item(i)
                    With ZeColumn

                        If Not .UniqueID.StartsWith("Nouve") Then
                            Select Case .UniqueID
                                Case "LineNum", "OldPurUnit", "OldStockUnit", "OldGereUM", "NewPurUnit", "NewStockUnit", "NewGereUM", "NumPerMsr"
                                    .Visible = False
                                Case "Mettre à jour"
                                    .Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                                Case "Convertir"
                                    .Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    With CType(ZeGridLines.Columns.Item(i), SAPbouiCOM.ComboBoxColumn)
                                        .DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                        .ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
                                        .ValidValues.Add("P", "Unité d'achat")
                                        .ValidValues.Add("I", "Unité de stock")
                                    End With
                                Case "Conversion"
                                    .TitleObject.Caption = "Conversion (Nouv. U.=> Ancienne U.)"
                                Case Else
                                    .Editable = False
                            End Select
                        Else

                            Select Case .UniqueID
                                Case "Nouveau code"
                                    .Editable = ReplaceItems

                                    ' Linking the column to the item master object puts a link
                                    ' arrow to the item on each code cell.
                                    CType(ZeColumn, SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbouiCOM.BoLinkedObject.lf_Items

                                Case Else
                                    .Editable = ReplaceItems
                            End Select
                        End If
                    End With
                Next

            End With

        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.loadSelect : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Runs before SAP handles an item event. Setting pBubbleEvent to False cancels the event.
    ''' </summary>
    Public Overrides Sub Form_BeforeItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' The close is refused only while the worker is alive and has not reached
                ' endUpdate. DoValidation sets endUpdate before closing the window itself, so its
                ' own Close call passes this test.
                If TrdUpdate IsNot Nothing AndAlso TrdUpdate.IsAlive AndAlso (Not endUpdate) Then
                    MG2S_SBOClass.SBOTools.SetStatusBarMessage("La mise à jour des prix est toujours en cours, fermeture de l'assistant impossible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    pBubbleEvent = False
                    Exit Sub
                End If
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                SBOForm.Freeze(True)
                ' GetDataTableRowIndex maps a grid row to its DataTable row; the two differ once
                ' the grid has been sorted.
                Dim Dtrow As Integer = ZeGridLines.GetDataTableRowIndex(ZeGridLines.GetCellFocus.rowIndex)
                Dim pItemCode As String = StrClean(CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).GetText(pEvent.Row).Trim, False)

                Dim PriceForm As SAPbobsCOM.Recordset
                'RecordSet initialisé pour une utilisation ultérieure
                PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
                ' The new designation is cleared when the typed code is not in
                ' MG2S_DVT_ListeArticles.
                PriceForm.DoQuery("Select 1 from ""MG2S_DVT_ListeArticles"" where ""ItemCode"" ='" & StrClean(pItemCode, False) & "'")
                If PriceForm.EoF Then
                    CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouvelle désignation", Dtrow, "")
                End If
                SBOForm.Freeze(False)

            ' On a sort event, the code at pEvent.Row is looked up in OITM. When it is not there,
            ' the sort is cancelled and the user is told the item will be created during
            ' validation, which UpdateGenericItems does by importing it from the reference base.
            Case SAPbouiCOM.BoEventTypes.et_GRID_SORT
                Dim Dtrow As Integer = ZeGridLines.GetDataTableRowIndex(pEvent.Row)
                Dim pItemCode As String = StrClean(CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).GetText(pEvent.Row).Trim, False)

                Dim PriceForm As SAPbobsCOM.Recordset
                'RecordSet initialisé pour une utilisation ultérieure
                PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
                PriceForm.DoQuery("Select 1 from OITM where ""ItemCode"" ='" & StrClean(pItemCode, False) & "'")
                If PriceForm.EoF Then
                    pBubbleEvent = False
                    MG2S_SBOClass.SBOTools.SetStatusBarMessage("Article inexistant dans SAP. Il sera créé par l'assistant lors de la validation", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End If


        End Select
    End Sub


    ''' <summary>
    ''' Offers the Créer article context menu only on a data row of the Nouveau code column and
    ''' records which row, LineNum and DocEntry it applies to. Any other right click clears those
    ''' values and removes the menu, so it never stays out of context.
    ''' </summary>
    Public Overrides Sub Form_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        LastRow = -1
        LastDoc = -1
        LastLine = -1
        If eventInfo.BeforeAction AndAlso eventInfo.ItemUID = "ZeGrid" AndAlso eventInfo.ColUID = "Nouveau code" AndAlso eventInfo.Row >= 0 Then
            LastRow = eventInfo.Row
            ' LineNum comes from the hidden LineNum column at the clicked grid row, so it is the
            ' purchase line number and not the visible Ligne.
            With CType(CType(SBOForm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Item("LineNum"), SAPbouiCOM.EditTextColumn)
                LastLine = CInt(.GetText(eventInfo.Row))
            End With
            LastDoc = CInt(ParentDocKey)
            ' The menu is added only if it is not already there, so repeated right clicks on the
            ' column do not add it twice.
            If Not SBOForm.Menu.Exists("MG2S_NewItem") Then SBOForm.Menu.Add("MG2S_NewItem", "Créer article", SAPbouiCOM.BoMenuType.mt_STRING, 0)
        Else
            If SBOForm.Menu.Exists("MG2S_NewItem") Then SBOForm.Menu.RemoveEx("MG2S_NewItem")
        End If

    End Sub
    ''' <summary>
    ''' Handler that runs after SAP has processed the event. Any exception is shown in the status
    ''' bar with its stack trace and inner exception, and is not rethrown.
    ''' </summary>
    Public Overrides Sub Form_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Window settings are saved under AppName and this form's UID before the
                    ' window goes away.
                    MG2S_SBOClass.SBOTools.FormSaveSettings(AppName, FormUID, True, False, "")
                Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Clicking a Convertir cell recomputes Anc. Unité, Nouv. Unité and Conversion
                    ' for that row from the value Convertir holds at that moment.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID = "Convertir" And pEvent.Row >= 0 Then
                        Dim Dtrow As Integer = ZeGridLines.GetDataTableRowIndex(pEvent.Row)
                        refreshConversion(FormUID, Dtrow)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

                    ' Tab (character 9) in a Nouveau code cell triggers the lookup, and only when
                    ' this window is the active form.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID = "Nouveau code" And pEvent.Row >= 0 And pEvent.CharPressed = 9 Then
                        If pEvent.FormUID = sboapp.Forms.ActiveForm.UniqueID Then
                            SBOForm.Freeze(True)
                            Dim Dtrow As Integer = ZeGridLines.GetDataTableRowIndex(pEvent.Row)
                            Dim pItemCode As String = StrClean(CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).GetText(pEvent.Row).Trim, False)
                            ' When the typed code is not in MG2S_DVT_ListeArticles, focus goes
                            ' back to the code cell and a picker is opened. All new-item values of
                            ' the row are then reset, with NewGereUM back to N, so no units from
                            ' an earlier code remain.
                            If Not LoadItemsData(FormUID, Dtrow, pItemCode) Then
                                CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).Click(pEvent.Row)
                                CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).ClickPicker(pEvent.Row + 1)


                                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouvelle désignation", Dtrow, "")
                                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouveau code", Dtrow, "")
                                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewPurUnit", Dtrow, "")
                                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewStockUnit", Dtrow, "")
                                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewGereUM", Dtrow, "N")
                            End If
                            SBOForm.Freeze(False)
                        End If
                    End If

                ' Double-clicking a code cell first clicks the designation cell and clicks the
                ' code cell again at the end. Data is reloaded only when a code is present and the
                ' designation is still empty, so a filled row is left as it is.
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    If ZeGridLines.GetCellFocus IsNot Nothing AndAlso ZeGridLines.Columns.Item(ZeGridLines.GetCellFocus.ColumnIndex).UniqueID = "Nouveau code" Then

                        SBOForm.Freeze(True)
                        Dim Dtrow As Integer = ZeGridLines.GetDataTableRowIndex(ZeGridLines.GetCellFocus.rowIndex)
                        CType(ZeGridLines.Columns.Item("Nouvelle désignation"), SAPbouiCOM.EditTextColumn).Click(ZeGridLines.GetCellFocus.rowIndex)

                        Dim PriceForm As SAPbobsCOM.Recordset
                        'RecordSet initialisé pour une utilisation ultérieure
                        PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)

                        Dim pItemCode As String = CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).GetText(ZeGridLines.GetCellFocus.rowIndex).Trim
                        Dim pItemName As String = CType(ZeGridLines.Columns.Item("Nouvelle désignation"), SAPbouiCOM.EditTextColumn).GetText(ZeGridLines.GetCellFocus.rowIndex).Trim

                        If pItemCode <> "" And pItemName = "" Then

                            LoadItemsData(FormUID, Dtrow, pItemCode)
                        End If

                        CType(ZeGridLines.Columns.Item("Nouveau code"), SAPbouiCOM.EditTextColumn).Click(ZeGridLines.GetCellFocus.rowIndex)
                        SBOForm.Freeze(False)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' bUpdate runs DoValidation on its own thread, so this handler returns at
                    ' once. The thread is checked again when FORM_CLOSE arrives.
                    If pEvent.ItemUID = "bUpdate" Then
                        TrdUpdate = New System.Threading.Thread(AddressOf DoValidation)
                        TrdUpdate.Start()

                    End If
            End Select
        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.ItemEvent : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If Not ex.InnerException Is Nothing Then MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.ItemEvent : " & ex.InnerException.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' This is Shared and takes the form UID, so it can run without the instance. It fills the new
    ''' code, name and units from MG2S_DVT_ListeArticles, and returns False without changing
    ''' anything when the code is not there.
    ''' </summary>
    Public Shared Function LoadItemsData(pformUID As String, DtRow As Integer, pItemCode As String) As Boolean
        Dim ZeGridLines As SAPbouiCOM.Grid = CType(sboforms.Item(pformUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
        Dim PriceForm As SAPbobsCOM.Recordset
        'Initialisation du RecordSet pour une utilisation ultérieure
        PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
        ' The query turns missing units into (Aucune) and missing entries into -1, so nulls reach
        ' the tests below as -1 or text.
        PriceForm.DoQuery("Select ""ItemName"", coalesce(""InvntryUom"", '(Aucune)')""InvntryUom"", coalesce(""IUoMEntry"", -1)""IUoMEntry"", coalesce(""BuyUnitMsr"", '(Aucune)')""BuyUnitMsr"", ""PUoMEntry"" ""PUoMEntry"" from ""MG2S_DVT_ListeArticles"" where ""ItemCode"" ='" & StrClean(pItemCode, False) & "'")

        If Not PriceForm.EoF Then
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouveau code", DtRow, pItemCode)
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouvelle désignation", DtRow, PriceForm.Fields.Item(0).Value.ToString)
            ' IUoMEntry above 0 means the new item uses a UoM group. Unit codes are then looked up
            ' in OUOM by entry, and a missing purchase entry shows (Aucune). Without a group, the
            ' free-text BuyUnitMsr and InvntryUom are used as they come.
            If PriceForm.Fields.Item("IUoMEntry").Value > 0 Then

                If PriceForm.Fields.Item("PUoMEntry").Value > 0 Then
                    CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewPurUnit", DtRow, SBOTools.GetSelect("Select ""UomCode"" from OUOM where ""UomEntry""=" & PriceForm.Fields.Item("PUoMEntry").Value.ToString))

                Else
                    CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewPurUnit", DtRow, "(Aucune)")

                End If
                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewStockUnit", DtRow, SBOTools.GetSelect("Select ""UomCode"" from OUOM where ""UomEntry""=" & PriceForm.Fields.Item("IUoMEntry").Value.ToString))

                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewGereUM", DtRow, "Y")

            Else
                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewPurUnit", DtRow, PriceForm.Fields.Item("BuyUnitMsr").Value.ToString)
                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewStockUnit", DtRow, PriceForm.Fields.Item("InvntryUom").Value.ToString)
                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("NewGereUM", DtRow, "N")
            End If
            ' Called last so that the conversion uses the NewGereUM value and the units just
            ' written.
            refreshConversion(pformUID, DtRow)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Recomputes Anc. Unité, Nouv. Unité and Conversion for one DataTable row, using the grid
    ''' found through the form UID. Overall, Conversion = OldConv × NumPerMsr / (NewConv × purchase
    ''' factor), where each term that does not apply in a branch is 1.
    ''' </summary>
    Private Shared Sub refreshConversion(pformUID As String, Dtrow As Integer)
        Dim ZeGridLines As SAPbouiCOM.Grid = CType(sboforms.Item(pformUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
        Dim pConvSelect As String = CStr(CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("Convertir", Dtrow))
        Dim pItemCode, NewItemCode As String
        pItemCode = CStr(CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("Code", Dtrow))
        NewItemCode = CStr(CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("Nouveau code", Dtrow))
        ' Only the displayed unit pair depends on Convertir at this point; the old/new purchase
        ' columns are used for P and the stock columns for anything else.
        If pConvSelect = "P" Then
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Anc. Unité", Dtrow, CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("OldPurUnit", Dtrow))
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouv. Unité", Dtrow, CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NewPurUnit", Dtrow))
        Else
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Anc. Unité", Dtrow, CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("OldStockUnit", Dtrow))
            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Nouv. Unité", Dtrow, CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NewStockUnit", Dtrow))
        End If

        Dim PriceForm As SAPbobsCOM.Recordset
        Dim OldConv, NewConv As Double

        PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
        ' OldConv and NewConv start at 1 and stay 1 for an item without a UoM group or when no row
        ' is found. Otherwise each is (T1.BaseQty × T2.AltQty) / (T1.AltQty × T2.BaseQty), with T1
        ' the item's inventory UoM and T2 its group's base UoM. For an inventory UoM of 1 = 12
        ' base units and a base row of 1 = 1, the value is (12 × 1) / (1 × 1) = 12.
        OldConv = 1
        If CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("OldGereUM", Dtrow) = "Y" Then
            PriceForm.DoQuery("Select  (T1.""BaseQty"" *T2.""AltQty"" )/(T1.""AltQty"" * T2.""BaseQty"") FROM ""MG2S_DVT_ListeArticles"" T0 INNER JOIN UGP1 T1 ON T0.""UgpEntry""= T1.""UgpEntry"" and T0.""IUoMEntry""=T1.""UomEntry"" INNER JOIN UGP1 T2 ON T0.""UgpEntry""= T2.""UgpEntry"" INNER JOIN OUGP T3 ON T0.""UgpEntry""= T3.""UgpEntry"" and T3.""BaseUom""=T2.""UomEntry"" where ""ItemCode""= '" & StrClean(pItemCode, False) & "'")
            If Not PriceForm.EoF Then OldConv = PriceForm.Fields.Item(0).Value
        End If

        NewConv = 1
        If CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NewGereUM", Dtrow) = "Y" Then
            PriceForm.DoQuery("Select  (T1.""BaseQty"" *T2.""AltQty"" )/(T1.""AltQty"" * T2.""BaseQty"") FROM ""MG2S_DVT_ListeArticles"" T0 INNER JOIN UGP1 T1 ON T0.""UgpEntry""= T1.""UgpEntry"" and T0.""IUoMEntry""=T1.""UomEntry"" INNER JOIN UGP1 T2 ON T0.""UgpEntry""= T2.""UgpEntry"" INNER JOIN OUGP T3 ON T0.""UgpEntry""= T3.""UgpEntry"" and T3.""BaseUom""=T2.""UomEntry"" where ""ItemCode""= '" & StrClean(NewItemCode, False) & "'")
            If Not PriceForm.EoF Then NewConv = PriceForm.Fields.Item(0).Value
        End If

        If CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NewGereUM", Dtrow) = "N" Then
            If pConvSelect = "I" Then
                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Conversion", Dtrow, 1 / ((1 / OldConv) * NewConv))

            Else

                PriceForm.DoQuery("Select case when coalesce(""NumInBuy"", 0)<=0 then 1 else ""NumInBuy"" end from ""MG2S_DVT_ListeArticles"" where ""ItemCode""='" & StrClean(NewItemCode, False) & "'")
                If Not PriceForm.EoF Then
                    CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Conversion", Dtrow, 1 /
                ((1 / OldConv) * NewConv * (1 / CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NumPerMsr", Dtrow)) * PriceForm.Fields.Item(0).Value))
                End If

            End If

        ElseIf pConvSelect = "I" Then

            CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Conversion", Dtrow, 1 / ((1 / OldConv) * NewConv))

        Else

            ' For P with a UoM group, the purchase factor is (T1.AltQty × T2.BaseQty) /
            ' (T1.BaseQty × T2.AltQty), with T1 the inventory row and T2 the purchase row. An
            ' inventory UoM of 1 = 1 base and a purchase UoM of 1 = 10 base give 10. With OldConv
            ' 1, NewConv 1 and NumPerMsr 1, Conversion is then 0.1. No row leaves Conversion
            ' unchanged.
            PriceForm.DoQuery("Select (T1.""AltQty"" * T2.""BaseQty"") / (T1.""BaseQty"" *T2.""AltQty"" ) FROM ""MG2S_DVT_ListeArticles"" T0 INNER JOIN UGP1 T1 ON T0.""UgpEntry""= T1.""UgpEntry"" and T0.""IUoMEntry""=T1.""UomEntry"" INNER JOIN UGP1 T2 ON T0.""UgpEntry""= T2.""UgpEntry"" and T0.""PUoMEntry""=T2.""UomEntry"" where ""ItemCode""= '" & StrClean(NewItemCode, False) & "'")
            If Not PriceForm.EoF Then

                CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).SetValue("Conversion", Dtrow, 1 /
            ((1 / OldConv) * NewConv * (1 / CType(ZeGridLines.DataTable, SAPbouiCOM.DataTable).GetValue("NumPerMsr", Dtrow)) * PriceForm.Fields.Item(0).Value))
            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by bUpdate and performs the whole update. An abort goes to
    ''' closing, a failed quotation save goes to cancel, and an exception goes to the Catch. All
    ''' three release the locks in CloseLock and close the waiting window when one was shown. Unless
    ''' endUpdate was reached, the editable columns and bUpdate are switched back on at the end so
    ''' the user can change the selection and try again.
    ''' </summary>
    Public Sub DoValidation()
        Dim DeviseSys, CurrentDevisDevise As String
        Dim FrmWait As clsWaiter = Nothing
        ' Keys are Series-DocNum pairs for the purchase quotation and its linked sales quotations,
        ' so a document reached twice is locked only once.
        Dim CloseLock As New Hashtable
        Try
            endUpdate = False
            SBOForm.ActiveItem = "tDocNum"
            ' The columns that feed the update are locked while it runs, because the rest of the
            ' method keeps reading them from the DataTable.
            ZeGridLines.Columns.Item("Mettre à jour").Editable = False
            ZeGridLines.Columns.Item("Nouveau code").Editable = False
            ZeGridLines.Columns.Item("Nouvelle désignation").Editable = False
            Dim LineNum As Integer
            Dim IsAtLeastOneChecked As Boolean
            ' Answer 2 is Non; any other answer goes on. A refusal skips the whole block and
            ' reaches closing with nothing locked and no waiter.
            If sboapp.MessageBox("Confirmez-vous la mise à jour des lignes sélectionnées ?", 1, "Oui", "Non", "") <> 2 Then
                Dim XPathToExecute As String

                ' The button stays disabled until the end of this method, which re-enables it
                ' unless the update completed.
                SBOForm.Items.Item("bUpdate").Enabled = False

                Dim PriceForm As SAPbobsCOM.Recordset
                'Initialisation du RecordSet pour une utilisation ultérieure
                PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)

                ' This is an optional check. A saved user query named 'Vérification MAJ Prix' in
                ' category MG2S_DVTC runs for each checked line whose item changes, with
                ' @@DocEntry and @@LineNum replaced. Without that query the check is skipped.
                PriceForm.DoQuery("select ""QString""  from OUQR T1 inner Join OQCN T2 on T1.""QCategory"" = T2.""CategoryId"" where T2.""CatName"" = 'MG2S_DVTC' and T1.""QName"" = 'Vérification MAJ Prix' ")
                If Not PriceForm.EoF Then
                    XPathToExecute = PriceForm.Fields.Item(0).Value.ToString

                    For LineNum = 0 To ZeGridLines.DataTable.Rows.Count - 1
                        Dim DocLineNum As Integer = CInt(ZeGridLines.DataTable.GetValue("LineNum", LineNum))
                        Dim DocNewItemCode As String = CStr(ZeGridLines.DataTable.GetValue("Nouveau code", LineNum))
                        Dim DocOldItemCode As String = CStr(ZeGridLines.DataTable.GetValue("Code", LineNum))
                        Dim IsChecked As Boolean = (CType(ZeGridLines.DataTable.GetValue("Mettre à jour", LineNum), String) = "Y")


                        If IsChecked AndAlso DocNewItemCode <> "" AndAlso DocOldItemCode <> DocNewItemCode Then
                            PriceForm.DoQuery(XPathToExecute.Replace("@@DocEntry", ParentDocKey.ToString()).Replace("@@LineNum", DocLineNum.ToString()))
                            ' A non-empty first column from the check query is shown as a warning.
                            ' Answering Non to any one of them abandons the update before anything
                            ' has been written.
                            If (Not PriceForm.EoF And Not PriceForm.Fields.Item(0).Value.ToString = "") AndAlso sboapp.MessageBox(CStr(PriceForm.Fields.Item(0).Value) & vbNewLine & "Confirmez vous la mise à jour de l'article en " & DocNewItemCode & "?", 1, "Oui", "Non", "") = 2 Then
                                GoTo closing
                            End If
                        End If
                    Next

                End If
                Dim CurrentDevisDate As Date = Now


                ' An oQuotations object. It holds the sales quotation being filled in the price
                ' phase and is carried across loop iterations until that quotation is saved.
                Dim XmlinOPQT As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                Dim PriceFormTmp As SAPbobsCOM.Recordset
                PriceFormTmp = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
                ' Concurrency check: if the history counter has moved since Form_Load, the
                ' quotation was saved elsewhere and the grid no longer matches it, so nothing is
                ' written.
                PriceForm.DoQuery("Select Max(""LogInstanc"") FROM ADOC where ""ObjType""='540000006' and ""DocEntry""='" & ParentDocKey & "' ")
                If Not PriceForm.EoF AndAlso LogInstanceLoaded <> PriceForm.Fields.Item(0).Value Then
                    sboapp.MessageBox("Mise à jour des prix impossible. Données modifiées par un autre utilisateur. Veuillez relancer l'assistant de mise à jour de prix.", 1, "Ok", "", "")
                    GoTo closing
                End If

                ' The warning about quotations that are not in progress is asked at most once. The
                ' first checked row whose Statut is neither En cours nor blank triggers it, and
                ' Oui ends the scan.
                For Dtrow = 0 To ZeGridLines.DataTable.Rows.Count - 1
                    If ZeGridLines.DataTable.GetValue("Mettre à jour", Dtrow) = "Y" AndAlso ZeGridLines.DataTable.GetValue("Statut", Dtrow) <> "En cours" AndAlso ZeGridLines.DataTable.GetValue("Statut", Dtrow) <> "" Then
                        If sboapp.MessageBox("Attention. Vous vous apprêter à mettre à jour des lignes provenant de devis qui ne sont pas en cours. Les frais sur achats seront ventilés sur ces lignes. Confirmez-vous la sélection de ces lignes?", 1, "Oui", "Non", "") = 2 Then
                            GoTo closing
                        Else
                            Exit For
                        End If
                    End If
                Next


                SBOTools.AddLog("Vérification de l'ouverture des appels / Devis qui vont être mis à jour ", 4)
                ' The purchase quotation itself becomes the first lock key.
                PriceForm.DoQuery("Select ""Series"",""DocNum"" from OPQT where ""DocEntry""='" & ParentDocKey & "'")
                If Not PriceForm.EoF Then
                    ' The key joins Series and DocNum with a dash. It is split on the dash later
                    ' to pass the series and the number separately to clsDocMonitor.
                    If Not CloseLock.ContainsKey(PriceForm.Fields.Item(0).Value.ToString & "-" & PriceForm.Fields.Item(1).Value.ToString) Then
                        CloseLock.Add(PriceForm.Fields.Item(0).Value.ToString & "-" & PriceForm.Fields.Item(1).Value.ToString, "")
                    End If
                End If
                ' These are the sales quotations linked to any parent line through @MG2S_LINKS,
                ' for U_DocType '23' or 'LINK_ACH'.
                PriceForm.DoQuery("Select ""Series"",""DocNum"" from OQUT where ""DocEntry"" in (Select ""U_DocEntry"" from ""@MG2S_LINEID_HA"" where ""U_DocType"" in ('23', 'LINK_ACH') and ""U_MG2S_LineID"" in (Select ""U_LineID_Vte"" from ""@MG2S_LINKS"" where ""U_LineID_Ach"" in (Select ""U_MG2S_IDLine"" from PQT1 where ""DocEntry""='" & ParentDocKey & "') group by ""U_LineID_Vte"")) ")
                While Not PriceForm.EoF
                    If Not CloseLock.ContainsKey(PriceForm.Fields.Item(0).Value.ToString & "-" & PriceForm.Fields.Item(1).Value.ToString) Then
                        CloseLock.Add(PriceForm.Fields.Item(0).Value.ToString & "-" & PriceForm.Fields.Item(1).Value.ToString, "")
                    End If
                    PriceForm.MoveNext()
                End While

                Dim StringOpen As String

                ' All documents are checked with clsDocMonitor.GetOpenState before any of them is
                ' marked. A non-empty answer says why one is busy, and the update stops before the
                ' next loop marks anything open.
                For Each TiersLink As String In CloseLock.Keys
                    StringOpen = clsDocMonitor.GetOpenState(CLng(TiersLink.Split("-")(0)), TiersLink.Split("-")(1), -1L, True, "", "SAP")
                    If StringOpen <> "" Then
                        sboapp.MessageBox("Mise à jour des prix impossible. Document n°" & TiersLink.Split("-")(1) & " : " & StringOpen, 1, "Ok", "", "")
                        GoTo closing
                    End If
                Next
                ' From here on, the closing and cancel labels and the Catch release each key with WriteClose.
                For Each TiersLink As String In CloseLock.Keys
                    ' Each document is marked as open for Mise à jour des prix until the exit code
                    ' calls WriteClose on it.
                    clsDocMonitor.WriteOpen("Mise à jour des prix", CLng(TiersLink.Split("-")(0)), CLng(TiersLink.Split("-")(1)))
                Next

                ' The waiter is created only after the locks are taken. The cancel path relies on
                ' it already existing.
                FrmWait = New clsWaiter()
                FrmWait.Show("Traitement en cours..." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
                SBOTools.AddLog("Debut de la mise à jour des tarifs", 4)
                SBOTools.AddLog("Vérification des modification d'articles", 4)


                ' Every line is first marked NC, and checked lines are set back to OK below. The
                ' totals, the freight split, vwACHATS and the linked-quotation query all select
                ' U_MG2S_StatutHA = 'OK', so unchecked lines drop out of this run.
                PriceForm.DoQuery("Update PQT1 Set ""U_MG2S_StatutHA""='NC' where ""DocEntry""='" & ParentDocKey & "'")
                Dim ItemUpdated As Boolean = False

                ' ItemForUpdate maps a line ID to a table holding OLDITEMCODE, NEWITEMCODE,
                ' NEWITEMNAME and CONVERSION. The same table object is stored under the purchase
                ' line ID and under each linked sales line ID, so a later change to it is seen
                ' under every key. When an ID is already present, the first entry is kept.
                Dim ItemForUpdate As New Hashtable
                For LineNum = 0 To ZeGridLines.DataTable.Rows.Count - 1
                    Dim DocLineNum As Integer = CInt(ZeGridLines.DataTable.GetValue("LineNum", LineNum))
                    Dim NewItemValue As New Hashtable
                    Dim DocOldItemCode As String = CStr(ZeGridLines.DataTable.GetValue("Code", LineNum))
                    Dim DocNewItemCode As String = CStr(ZeGridLines.DataTable.GetValue("Nouveau code", LineNum))
                    Dim DocNewItemname As String = CStr(ZeGridLines.DataTable.GetValue("Nouvelle désignation", LineNum))
                    NewItemValue.Add("OLDITEMCODE", DocOldItemCode)
                    NewItemValue.Add("NEWITEMCODE", DocNewItemCode)
                    NewItemValue.Add("NEWITEMNAME", DocNewItemname)
                    ' Despite its name, this holds only the current row's checkbox.
                    IsAtLeastOneChecked = (ZeGridLines.DataTable.GetValue("Mettre à jour", LineNum) = "Y")

                    If IsAtLeastOneChecked Then

                        PriceForm.DoQuery("Update PQT1 Set ""U_MG2S_StatutHA""='OK' where ""DocEntry""='" & ParentDocKey & "' and ""LineNum""='" & DocLineNum.ToString & "'")

                        ' A swap is recorded only when a new code was entered and it differs from
                        ' the old code, compared exactly as text.
                        If DocNewItemCode <> "" AndAlso DocOldItemCode <> DocNewItemCode Then

                            ' U_MG2S_IDLine is the key that ties this purchase line to sales lines
                            ' through @MG2S_LINKS and @MG2S_LINEID_HA.
                            PriceForm.DoQuery("Select ""U_MG2S_IDLine"" from PQT1 where ""DocEntry""='" & ParentDocKey & "' and ""LineNum""='" & DocLineNum.ToString & "'")
                            If Not PriceForm.EoF Then
                                Dim IDLine As String = PriceForm.Fields.Item(0).Value.ToString
                                ' Conversion is taken as it stands in the grid, whether computed
                                ' or typed by the user.
                                Dim NewConversion As Double = CType(ZeGridLines.DataTable.GetValue("Conversion", LineNum), Double)


                                PriceForm.DoQuery("Select case when coalesce(""NumInBuy"", 0)<=0 then 1 else ""NumInBuy"" end, coalesce(""UgpEntry"", -1)""UgpEntry"", coalesce(""IUoMEntry"", -1)""IUoMEntry"", coalesce(""SUoMEntry"", -1)""SUoMEntry"", coalesce(""PUoMEntry"", -1)""PUoMEntry"" from ""MG2S_DVT_ListeArticles"" where ""ItemCode""='" & StrClean(DocNewItemCode, False) & "'")
                                If Not PriceForm.EoF Then
                                    ' If the new item has a UoM group, it needs both an inventory
                                    ' and a purchase default UoM; otherwise the whole update is
                                    ' abandoned. For P, the grid factor is multiplied by NumInBuy
                                    ' and divided by NumPerMsr. For a row computed with NumInBuy
                                    ' this removes those terms: 0.5 × 12 / 6 = 1.
                                    ' UpdateGenericItems applies the result to quantities already
                                    ' converted to stock units.
                                    If PriceForm.Fields.Item("UgpEntry").Value <> -1 AndAlso (PriceForm.Fields.Item("IUoMEntry").Value = -1 Or PriceForm.Fields.Item("PUoMEntry").Value = -1) Then
                                        sboapp.MessageBox("La modification de l'article '" & DocOldItemCode & "' en '" & DocNewItemCode & "' n'est pas possible." & vbNewLine & " Merci de vous assurer de la présence d'une code UM par défaut pour les achats et les ventes pour le nouvel article.", 1, "Ok", "", "")
                                        SBOTools.AddLog("Abandon de la mise à jour des prix", 4)
                                        GoTo closing
                                    Else
                                        If ZeGridLines.DataTable.GetValue("Convertir", LineNum) = "P" Then
                                            NewConversion = (NewConversion * PriceForm.Fields.Item(0).Value) / ZeGridLines.DataTable.GetValue("NumPerMsr", LineNum)
                                        End If

                                    End If

                                End If

                                NewItemValue.Add("CONVERSION", NewConversion)
                                If Not ItemForUpdate.Contains(IDLine) Then
                                    ItemForUpdate.Add(IDLine, NewItemValue)
                                End If

                                ' Every sales line linked to this purchase line gets the same
                                ' swap, so UpdateGenericItems can replace the item on both sides.
                                PriceForm.DoQuery("Select ""U_LineID_Vte"" from ""@MG2S_LINKS"" where ""U_LineID_Ach""='" & StrClean(IDLine, False) & "' group by ""U_LineID_Vte"" ")
                                While Not PriceForm.EoF
                                    If Not ItemForUpdate.Contains(PriceForm.Fields.Item(0).Value.ToString) Then
                                        ItemForUpdate.Add(PriceForm.Fields.Item(0).Value.ToString, NewItemValue)
                                    End If
                                    PriceForm.MoveNext()
                                End While

                                ItemUpdated = True

                            End If
                        End If

                    End If
                Next



                SBOTools.AddLog("Modification des articles", 4)
                ' When swaps were requested but ReplaceItems is False, the user may still go on
                ' with prices only. The swaps collected above are then ignored, because
                ' UpdateGenericItems is not called.
                If ItemUpdated AndAlso Not ReplaceItems Then
                    If sboapp.MessageBox("La modification des articles n'est pas possible pour cet appel d'offre (Ligne de devis partiellement cloturés). Confirmez-vous néanmoins la mise à jour des tarifs?", 1, "Oui", "Non", "") = 2 Then
                        SBOTools.AddLog("Abandon de la mise à jour des prix", 4)

                        GoTo closing
                    End If
                    SBOTools.AddLog("Abandon de la mise à jour des articles : Les prix seront néanmoins mis à jour", 4)

                End If
                ' Item swaps run before the price phase. A False result has already been rolled
                ' back and reported, so this only stops the update.
                If ReplaceItems AndAlso ItemUpdated AndAlso Not UpdateGenericItems(ItemForUpdate, FrmWait) Then
                    GoTo closing
                End If


                SBOTools.AddLog("Mise à jour des ZU de l'appel d'offre ", 4)

                FrmWait.SetMessage("2 de 2 : Mise à jour des tarifs en cours ... " & vbNewLine & "Calcul des prix sur appel d'offre")

                Dim SBOBob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
                DeviseSys = SBOBob.GetSystemCurrency().Fields.Item(0).Value.ToString
                Dim chrono, chrono2 As clsChrono
                chrono = New clsChrono(True, True)
                chrono2 = New clsChrono(True, True)
                Dim tDelayUpdateTarif As Double = 0

                Dim ParentDocTot, ParentDocFretTot As Double

                ' The document currency is compared with DeviseSys, read just before from SBObob,
                ' to choose between LineTotal and TotalFrgn.
                PriceForm.DoQuery("Select ""DocCur"" from OPQT where ""DocEntry""=" & ParentDocKey)
                If Not PriceForm.EoF Then
                    CurrentDevisDevise = CStr(PriceForm.Fields.Item(0).Value)
                End If


                ' ParentDocTot is the total of the open lines selected for this run.
                ' ParentDocFretTot is the document-level freight from PQT3. Both are used up line
                ' by line in the loop below.
                PriceForm.DoQuery("Select Sum(""LineTotal""), Sum(""TotalFrgn"") from PQT1 where ""LineStatus""='O' and ""U_MG2S_StatutHA""='OK' and ""DocEntry""=" & ParentDocKey)
                If Not PriceForm.EoF Then
                    If CurrentDevisDevise <> DeviseSys Then
                        ParentDocTot = CType(PriceForm.Fields.Item(1).Value, Double)
                    Else
                        ParentDocTot = CType(PriceForm.Fields.Item(0).Value, Double)
                    End If
                End If
                PriceForm.DoQuery("Select Sum(""LineTotal""), Sum(""TotalFrgn"") from PQT3 where ""DocEntry""=" & ParentDocKey)
                If Not PriceForm.EoF Then
                    If CurrentDevisDevise <> DeviseSys Then
                        ParentDocFretTot = CType(PriceForm.Fields.Item(1).Value, Double)
                    Else
                        ParentDocFretTot = CType(PriceForm.Fields.Item(0).Value, Double)
                    End If
                End If
                Dim LockDoc As Boolean = False
                ' Closed lines marked OK are only reported. The per-line query below reads open
                ' lines only, so those lines keep their old values.
                PriceForm.DoQuery("Select 1 from PQT1 where ""LineStatus""='C' and ""U_MG2S_StatutHA""='OK' and ""DocEntry""=" & ParentDocKey)
                If Not PriceForm.EoF Then
                    sboapp.MessageBox("Au moins une ligne de l'appel d'offre est cloturée. Ces lignes ne seront pas mises à jour.", 1, "Ok", "", "")
                    LockDoc = True
                End If


                ' Each open selected line with a non-zero quantity is read with its own line
                ' freight summed from PQT2. The left join keeps lines without line freight, at
                ' zero.
                PriceForm.DoQuery("Select T0.""LineNum"",T0.""LineTotal"",T0.""TotalFrgn"",""UseBaseUn"",""NumPerMsr"",""Quantity"", SUM(coalesce(T1.""TotalFrgn"",0)) ""FrgnFret"", SUM(coalesce(T1.""LineTotal"",0)) fret from PQT1  T0 left join PQT2 T1 on T0.""LineNum"" = T1.""LineNum"" and T0.""DocEntry""= T1.""DocEntry""  where ""LineStatus""='O' and ""U_MG2S_StatutHA""='OK' and T0.""Quantity""<>0 and T0.""DocEntry"" =" & ParentDocKey & " group by T0.""LineNum"",T0.""LineTotal"",T0.""TotalFrgn"",""UseBaseUn"",""NumPerMsr"",""Quantity""")
                While Not PriceForm.EoF
                    Dim LineFretTot As Double
                    Dim UpdateTarifFields As SAPbobsCOM.Fields = PriceForm.Fields

                    Dim QteInStock, CurrentLineFrgnFrais As Double
                    ' QteInStock puts the line quantity in stock units. With UseBaseUn N, 5
                    ' purchase units with a NumPerMsr of 12 count as 60; otherwise Quantity is
                    ' used as it is.
                    If UpdateTarifFields.Item("UseBaseUn").Value = "N" Then
                        QteInStock = CType(UpdateTarifFields.Item("Quantity").Value * UpdateTarifFields.Item("NumPerMsr").Value, Double)
                    Else
                        QteInStock = CType(UpdateTarifFields.Item("Quantity").Value, Double)
                    End If
                    ' Foreign amounts are used whenever the document currency is not the system
                    ' currency, the same choice as for ParentDocTot and ParentDocFretTot.
                    ' U_MG2S_DeviseHA records that currency.
                    If CurrentDevisDevise <> DeviseSys Then
                        CurrentLineFrgnFrais = UpdateTarifFields.Item("TotalFrgn").Value
                        LineFretTot = UpdateTarifFields.Item("FrgnFret").Value / QteInStock
                    Else
                        CurrentLineFrgnFrais = UpdateTarifFields.Item("LineTotal").Value
                        LineFretTot = UpdateTarifFields.Item("fret").Value / QteInStock
                    End If

                    Dim LineFret As Double

                    ' Document freight is split in proportion to line totals and rounded to 2
                    ' decimals. Both running totals are reduced after each line, so the last line
                    ' takes the rounding remainder. With lines of 100 and 200 and freight of 10,
                    ' the first line gets 3.33, leaving 6.67 over 200; the second gets 6.67, and
                    ' the sum is exactly 10. A zero total gives no document freight.
                    If ParentDocTot <> 0 Then
                        LineFret = System.Math.Round(CurrentLineFrgnFrais / ParentDocTot * ParentDocFretTot, 2)
                    Else
                        LineFret = 0
                    End If

                    LineFretTot += (LineFret / QteInStock)
                    ParentDocFretTot -= LineFret

                    ' Values are stored per stock unit. With LineTotal 120, 60 stock units, line
                    ' freight 6 and a document share of 3, PrixHA is 2 and FraisHA is 6/60 + 3/60
                    ' = 0.15.
                    PriceFormTmp.DoQuery("Update PQT1 Set ""U_MG2S_PrixHA""= " & ValClean(CurrentLineFrgnFrais / QteInStock, False, True) & ", ""U_MG2S_FraisHA""= " & ValClean(LineFretTot, False, True) & ",  ""U_MG2S_DeviseHA""= '" & StrClean(CurrentDevisDevise, False) & "'  where ""LineNum""=" & PriceForm.Fields.Item(0).Value.ToString & " and ""DocEntry""=" & ParentDocKey)
                    ParentDocTot -= CurrentLineFrgnFrais
                    UpdateTarifFields = Nothing
                    PriceForm.MoveNext()
                End While

                SBOTools.AddLog("Mise à jour des ZU de l'appel d'offre ; Effectué", 4)


                chrono.ToString()

                ' Returns one row for each linked sales quotation that has a line tied to a
                ' purchase line of this quotation marked OK. Lines left unchecked, marked NC, no
                ' longer lead to a quotation here.
                PriceForm.DoQuery("Select T0.""DocEntry"", OQUT.""CANCELED"" , OQUT.""DocStatus"",OQUT.""DocNum""  from OQUT     INNER JOIN ""MG2S_DVTC_vwAchatLiesDevis""(0) T0 on T0.""DocEntry""=OQUT.""DocEntry"" Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry"" as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode""       inner join ""@MG2S_LINKS""  T2 on T2.""U_LineID_Vte""=T0.""U_MG2S_IDLine""  Inner join (Select T0.""U_MG2S_IDLine"", T0.""DocEntry""  from PQT1 T0  Inner join ""@MG2S_LINEID_HA"" T1 on T0.""U_MG2S_IDLine""=T1.""U_MG2S_LineID"" and T1.""U_DocEntry""=cast(T0.""DocEntry""  as Varchar(20)) and T1.""U_DocType""=T0.""ObjType"" and T1.""U_ItemCode""=T0.""ItemCode"" where T0.""U_MG2S_StatutHA"" ='OK')  V  on V.""U_MG2S_IDLine"" =T2.""U_LineID_Ach""   Where V.""DocEntry"" ='" & ParentDocKey & "'   group by T0.""DocEntry"", OQUT.""CANCELED"" , OQUT.""DocStatus"",OQUT.""DocNum""  ")


                tDelayUpdateTarif += chrono.ValueSeconds

                Dim CurrentDevisDocNum As String = ""
                Dim UpdatedOQUT As New Hashtable
                ' Quotations are handled one at a time in XmlinOPQT. A new DocNum first saves the
                ' previous quotation (the document update, then the queued @MG2S_DVTC_LACHL
                ' statements) and only then loads the next one. FlushToTableSQL is cleared on each
                ' load, so each save runs the statements queued for its own quotation. A failed
                ' save jumps to cancel.
                While Not PriceForm.EoF

                    SBOTools.AddLog("Mise à jour du devis n°" & PriceForm.Fields.Item("DocNum").Value.ToString, 3)
                    FrmWait.SetMessage("2 de 2 : Mise à jour des tarifs en cours ... " & vbNewLine & "Mise à jour des prix (Devis n°" & PriceForm.Fields.Item("DocNum").Value.ToString & ")")
                    ' A closed or cancelled quotation is reported and skipped without becoming the
                    ' current one. If none is current yet, the next open quotation is loaded as
                    ' the first.
                    If PriceForm.Fields.Item("DocStatus").Value = "C" OrElse PriceForm.Fields.Item("CANCELED").Value = "Y" Then
                        sboapp.MessageBox("Impossible de mettre à jour le devis n° " & PriceForm.Fields.Item("DocNum").Value.ToString & ". Ce devis est cloturé.", 1, "Ok", "", "")

                        SBOTools.AddLog("Impossible de mettre à jour le devis n° " & PriceForm.Fields.Item("DocNum").Value.ToString & ". Ce devis est cloturé.", 2)

                    Else
                        Dim RslCurDevis As Boolean = True
                        If CurrentDevisDocNum = "" Then
                            RslCurDevis = XmlinOPQT.GetByKey(CInt(PriceForm.Fields.Item("DocEntry").Value.ToString))
                            CurrentDevisDocNum = PriceForm.Fields.Item("DocNum").Value.ToString
                            ' LockDoc is reset for each loaded quotation, so the message about
                            ' partly handled lines appears at most once per quotation.
                            LockDoc = False
                            PurchaseInfos.FlushToTableSQL.Clear()
                        Else
                            If CurrentDevisDocNum <> PriceForm.Fields.Item("DocNum").Value.ToString Then

                                UpdatedOQUT.Add(XmlinOPQT.DocNum.ToString, "N°" & XmlinOPQT.DocNum.ToString & " Client " & XmlinOPQT.CardName & " (" & XmlinOPQT.CardCode & ")")
                                If XmlinOPQT.Update() <> 0 OrElse Not PurchaseInfos.FlushToTable() Then
                                    SBOTools.AddLog("Impossible de mettre à jour le devis : " & sbocomp.GetLastErrorDescription, 0)
                                    GoTo cancel
                                Else
                                    SBOTools.AddLog("Devis mis à jour avec succes ", 4)
                                End If
                                RslCurDevis = XmlinOPQT.GetByKey(CInt(PriceForm.Fields.Item("DocEntry").Value.ToString))
                                CurrentDevisDocNum = PriceForm.Fields.Item("DocNum").Value.ToString
                                PurchaseInfos.FlushToTableSQL.Clear()
                                LockDoc = False
                            Else
                                RslCurDevis = True
                            End If
                        End If
                        ' A quotation that cannot be loaded stops the update through closing.
                        ' Quotations already saved keep their changes.
                        If Not RslCurDevis Then
                            SBOTools.AddLog("Impossible d'acceder au devis n° " & PriceForm.Fields.Item("DocNum").Value.ToString, 3)
                            sboapp.MessageBox("Impossible d'acceder au devis n° " & PriceForm.Fields.Item("DocNum").Value.ToString, 1, "Ok", "", "")
                            GoTo closing
                        End If

                        With XmlinOPQT.Lines
                            For i As Integer = 0 To .Count - 1
                                .SetCurrentLine(i)
                                FrmWait.SetMessage("2 de 2 : Mise à jour des tarifs en cours ... " & vbNewLine & "Mise à jour du devis n°" & PriceForm.Fields.Item("DocNum").Value.ToString & " ; Ligne " & i.ToString & "/" & .Count.ToString & ")")

                                Dim ArtUpdateFields As SAPbobsCOM.Fields
                                ArtUpdateFields = .UserFields.Fields
                                ' Only fully open lines are updated: the line is open and
                                ' RemainingOpenQuantity still equals Quantity.
                                If .LineStatus = SAPbobsCOM.BoStatus.bost_Open AndAlso .RemainingOpenQuantity = .Quantity Then

                                    chrono.ToString()
                                    ' @MG2S_DVTC_LACHL rows are found by this quotation's DocEntry
                                    ' together with the line's U_MG2S_DVTC_IDLAL.
                                    PriceFormTmp.DoQuery("Select * from ""@MG2S_DVTC_LACHL"" where ""U_DocEntry""=" & XmlinOPQT.DocEntry.ToString & " and ""U_BaseLineNum""='" & StrClean(ArtUpdateFields.Item("U_MG2S_DVTC_IDLAL").Value.ToString, False) & "'")

                                    Dim pArray As New Collection
                                    Dim pIsOK As Boolean = True
                                    ' Rows in @MG2S_DVTC_LACHL for this line mean its purchase
                                    ' values are kept there, so they are queued as table updates.
                                    ' Otherwise the line's own IDLine is written onto the document
                                    ' line.
                                    If Not PriceFormTmp.EoF Then
                                        pIsOK = False
                                        Dim rst2 As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
                                        While Not PriceFormTmp.EoF

                                            ' A linked-purchase row counts only when
                                            ' MG2S_DVTC_vwACHATS, given this purchase quotation
                                            ' and that row's line ID, returns a line with StatutHA
                                            ' OK, meaning a line selected for this run.
                                            rst2.DoQuery("Select 1 from ""MG2S_DVTC_vwACHATS""(" & ParentDocKey & ",'" & StrClean(PriceFormTmp.Fields.Item("U_MG2S_IDLine").Value.ToString, False) & "') V where ""StatutHA""='OK'")
                                            If Not rst2.EoF Then
                                                pArray.Add(PriceFormTmp.Fields.Item("U_MG2S_IDLine").Value.ToString)
                                            End If

                                            PriceFormTmp.MoveNext()

                                        End While

                                    Else

                                        PriceFormTmp.DoQuery("Select 1 from ""MG2S_DVTC_vwACHATS""(" & ParentDocKey & ",'" & StrClean(ArtUpdateFields.Item("U_MG2S_IDLine").Value.ToString, False) & "') V where ""StatutHA""='OK'")
                                        If Not PriceFormTmp.EoF Then
                                            pArray.Add(ArtUpdateFields.Item("U_MG2S_IDLine").Value.ToString)
                                        End If
                                    End If
                                    tDelayUpdateTarif += chrono.ValueSeconds
                                    ' pIsOK chooses the target for every collected ID: either the
                                    ' document line, or queued statements for @MG2S_DVTC_LACHL.
                                    For Each AchLineID As String In pArray
                                        chrono.ToString()
                                        If AchLineID <> "" Then
                                            ' One PurchaseInfos is built for each collected ID
                                            ' from its MG2S_DVTC_vwACHATS rows. It is then written
                                            ' onto the current document line, or queued as updates
                                            ' for @MG2S_DVTC_LACHL.
                                            Dim PurInfo As New PurchaseInfos(AchLineID, ParentDocKey)
                                            If pIsOK Then
                                                PurInfo.FlushToLine(XmlinOPQT.Lines)
                                            Else
                                                PurInfo.PrepareFlushToTable()
                                            End If
                                        End If
                                    Next

                                Else
                                    If Not LockDoc Then sboapp.MessageBox("Au moins une ligne du devis n°" & XmlinOPQT.DocNum.ToString & " est cloturée ou partiellement tranformée. Ces lignes ne seront pas mises à jour.", 1, "Ok", "", "")
                                    LockDoc = True

                                End If
                            Next
                        End With
                    End If
                    PriceForm.MoveNext()
                End While


                ' The last loaded quotation is saved after the loop, with the same save-then-flush
                ' order and the same failure handling as inside it.
                If CurrentDevisDocNum <> "" Then
                    UpdatedOQUT.Add(XmlinOPQT.DocNum.ToString, "N°" & XmlinOPQT.DocNum.ToString & " Client " & XmlinOPQT.CardName & " (" & XmlinOPQT.CardCode & ")")
                    FrmWait.SetMessage("2 de 2 : Mise à jour des tarifs en cours ... " & vbNewLine & "Sauvergarde du devis")
                    If XmlinOPQT.Update() <> 0 OrElse Not PurchaseInfos.FlushToTable() Then
                        SBOTools.AddLog("Impossible de mettre à jour le devis : " & sbocomp.GetLastErrorDescription, 0)
                        GoTo cancel
                    Else
                        SBOTools.AddLog("Devis mis à jour avec succes ", 4)
                    End If

                    PurchaseInfos.FlushToTableSQL.Clear()
                End If

                CurrentDevisDate = Now


                ' This runs after every quotation is saved. UpdateDocuments reloads each one by
                ' DocNum and recomputes prices from MG2S_GetLinePrice, which is given document
                ' key and line number.
                If UpdatedOQUT.Count > 0 Then
                    For Each DevisDocNum As String In UpdatedOQUT.Keys
                        UpdateDocuments(SAPbobsCOM.BoObjectTypes.oQuotations, DevisDocNum, True, True)
                    Next
                    Dim DevisUpdated As String = "Les devis suivants ont été mis à jour : "

                    ' The summary lists each saved quotation with its customer, as recorded in
                    ' UpdatedOQUT before the save.
                    For Each DevisDocNum As String In UpdatedOQUT.Keys
                        DevisUpdated += vbNewLine & UpdatedOQUT(DevisDocNum)
                    Next
                    sboapp.MessageBox(DevisUpdated)
                Else
                    MG2S_SBOClass.SBOTools.SetStatusBarMessage("Aucun devis mis à jour", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                End If


                ' endUpdate is set before Close, so Form_BeforeItemEvent lets this close through
                ' while the thread is still alive and the controls are not re-enabled below.
                endUpdate = True


                SBOForm.Close()

            End If
' Reached after a refusal, after an abort, and after the successful close above. Every key in
' CloseLock gets WriteClose, and the waiter is closed if it was shown.
closing:
            For Each TiersLink As String In CloseLock.Keys
                clsDocMonitor.WriteClose(CLng(TiersLink.Split("-")(0)), CLng(TiersLink.Split("-")(1)), "")
            Next
            If Not FrmWait Is Nothing Then FrmWait.Close()
            GoTo bye
' Reached only from the two quotation saves, both after the waiter was created, so FrmWait is
' closed without a null test. The DI error text is shown once the locks are released.
cancel:
            For Each TiersLink As String In CloseLock.Keys
                clsDocMonitor.WriteClose(CLng(TiersLink.Split("-")(0)), CLng(TiersLink.Split("-")(1)), "")
            Next

            FrmWait.Close()
            MG2S_SBOClass.SBOTools.SetStatusBarMessage(sbocomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

bye:

        Catch ex As Exception
            ' No transaction wraps the price phase, so quotations saved before the exception keep
            ' their changes. Only the locks and the waiter are cleaned up here.
            For Each TiersLink As String In CloseLock.Keys
                clsDocMonitor.WriteClose(CLng(TiersLink.Split("-")(0)), CLng(TiersLink.Split("-")(1)), "")
            Next
            If Not FrmWait Is Nothing Then FrmWait.Close()
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.dovalidation : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If Not ex.InnerException Is Nothing Then MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.dovalidation : " & ex.InnerException.Message & vbNewLine & ex.InnerException.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
        Try
            ' Runs on every exit path. When the update did not complete, the columns and the
            ' button are restored, and code and designation follow ReplaceItems again.
            If Not endUpdate Then
                ZeGridLines.Columns.Item("Mettre à jour").Editable = True
                ZeGridLines.Columns.Item("Nouveau code").Editable = ReplaceItems
                ZeGridLines.Columns.Item("Nouvelle désignation").Editable = ReplaceItems
                SBOForm.Items.Item("bUpdate").Enabled = True

                SBOForm.Update()
            End If
        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("ModuleAchat_frmLineAchat.dovalidation : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' This reloads an open quotation, or an order for any other doctype, by DocNum and refreshes
    ''' its fully open lines from MG2S_GetLinePrice. A closed or missing document only shows a
    ''' message. An update failure is reported but not returned to the caller.
    ''' </summary>
    Public Shared Sub UpdateDocuments(doctype As SAPbobsCOM.BoObjectTypes, DocNum As String, DoMargeUpdate As Boolean, DoPriceUpdate As Boolean)


        Dim pDevEntry As String

        Dim PriceForm As SAPbobsCOM.Recordset
        Dim SBOBob As SAPbobsCOM.SBObob
        Dim pIsOK As Boolean
        Dim PriceDoc As SAPbobsCOM.Documents
        'RecordSet initialisé pour une utilisation ultérieure
        PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
        SBOBob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        Select Case doctype
            Case SAPbobsCOM.BoObjectTypes.oQuotations
                ' Only an open document is looked up. Any doctype other than oQuotations reads
                ' ORDR, while the business object is still created from doctype.
                PriceForm.DoQuery("Select ""DocEntry"" from OQUT where ""DocNum""='" & StrClean(DocNum, False) & "' and ""DocStatus""='O' ")
            Case Else
                PriceForm.DoQuery("Select ""DocEntry"" from ORDR where ""DocNum""='" & StrClean(DocNum, False) & "' and ""DocStatus""='O' ")
        End Select
        PriceDoc = sbocomp.GetBusinessObject(doctype)
        ' The DocEntry must be found and loaded; otherwise a message is shown and nothing is
        ' changed.
        If Not PriceForm.EoF AndAlso PriceDoc.GetByKey(CInt(PriceForm.Fields.Item(0).Value.ToString)) Then
            pDevEntry = PriceForm.Fields.Item(0).Value.ToString
        Else
            sboapp.MessageBox("Impossible de mettre à jour le document n°" & DocNum & ". Document cloturé ou introuvable.", 1, "Ok", "", "")
            Exit Sub
        End If


        pIsOK = False
        For i As Integer = 0 To PriceDoc.Lines.Count - 1
            PriceDoc.Lines.SetCurrentLine(i)
            ' Lines that are closed or partly transferred are skipped. pIsOK makes sure they are
            ' reported only once for the document.
            If PriceDoc.Lines.LineStatus = SAPbobsCOM.BoStatus.bost_Open AndAlso PriceDoc.Lines.RemainingOpenQuantity = PriceDoc.Lines.Quantity Then
                ' MG2S_GetLinePrice receives the object code, DocEntry and LineNum. GrossBuyPrice
                ' is set only on regular lines. UnitPrice is set only when the returned value is
                ' non-zero, multiplied by DocRate (10 at rate 1.1 becomes 11), and the line
                ' currency becomes the document currency.
                PriceForm.DoQuery("Select ""GrossBuyPr"", ""UnitPrice"" from ""MG2S_GetLinePrice"" (" & PriceDoc.DocObjectCodeEx & "," & PriceDoc.DocEntry.ToString & "," & PriceDoc.Lines.LineNum.ToString & ") ")
                If Not PriceForm.EoF Then
                    If DoMargeUpdate AndAlso PriceDoc.Lines.LineType = SAPbobsCOM.BoDocLineType.dlt_Regular Then
                        PriceDoc.Lines.GrossBuyPrice = CType(PriceForm.Fields.Item("GrossBuyPr").Value, Double)
                    End If
                    If DoPriceUpdate AndAlso PriceForm.Fields.Item("UnitPrice").Value <> 0 Then
                        PriceDoc.Lines.UnitPrice = PriceForm.Fields.Item("UnitPrice").Value * PriceDoc.DocRate
                        PriceDoc.Lines.Currency = PriceDoc.DocCurrency
                    End If
                End If
            ElseIf Not pIsOK Then
                sboapp.MessageBox("Au moins une ligne de document n°" & DocNum & " est cloturée ou partiellement transformée. Ces lignes ne seront pas mises à jour.", 1, "Ok", "", "")
                pIsOK = True
            End If
        Next

        If PriceDoc.Update() <> 0 Then
            sboapp.MessageBox("Impossible de mettre à jour le document n° " & DocNum & " : " & sbocomp.GetLastErrorDescription, 1, "Ok", "", "")
        End If

    End Sub


    ''' <summary>
    ''' Replaces items on the purchase quotation and on its linked sales quotations, keeping
    ''' quantities and prices consistent through CONVERSION. It returns False after rolling back on
    ''' any error. Each document is rebuilt rather than edited in place: lines are changed in memory
    ''' and exported as XML, the document is cut to one open line and saved, the XML lines are
    ''' appended with fresh LineNums and saved, and the leftover line is deleted.
    ''' </summary>
    Private Function UpdateGenericItems(ItemForUpdate As Hashtable, ByRef FrmWait As clsWaiter) As Boolean
        UpdateGenericItems = True
        Dim errormsg As String = ""
        Try
            ' Makes GetAsXML return XML text in the import/export layout. That text is edited and
            ' fed back through Browser.ReadXml below.
            sbocomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            sbocomp.XMLAsString = True
            Dim chrono, chrono2 As clsChrono
            chrono = New clsChrono(True, True)
            chrono2 = New clsChrono(True, True)

            SBOTools.AddLog("UpdateGenericItems : Début", 4)
            Dim PriceForm As SAPbobsCOM.Recordset
            Dim PriceFormTmp As SAPbobsCOM.Recordset
            Dim NbLineInDevis As Integer
            Dim IDLine As String
            Dim LinkList As Collection
            Dim SQLString As String
            PriceForm = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
            PriceFormTmp = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)

            LinkList = New Collection

            FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Import des articles de la base référence")

            ' The first pass resolves each new code to a local item. Several IDs may share one
            ' value table; once that table is rewritten, its code is found in OITM on later
            ' passes.
            For Each IDLine In ItemForUpdate.Keys

                Dim ItemValue As Hashtable = CType(ItemForUpdate.Item(IDLine), Hashtable)
                Dim LocalItemCode As String = ""

                ' The new code may match an existing item by its code or by U_SYMETIX_DVT_ItemCode,
                ' ignoring case. The item's own code is then used.
                PriceForm.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") = UPPER('" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "') or  UPPER(""U_SYMETIX_DVT_ItemCode"") = UPPER('" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "') ")
                If PriceForm.EoF Then
                    ' Each import runs in its own transaction and is committed at once, so
                    ' imported items remain even if the replacement is rolled back later. A failed
                    ' import rolls back just that import through ExitFunct.
                    SBOTools.StartTransaction()
                    SBOTools.AddLog("UpdateGenericItems : Création d'article depuis base référence : " & CStr(ItemValue.Item("NEWITEMCODE")), 4)
                    If SharedTools_ImportArticle.ImportFromBaseRef(CStr(ItemValue.Item("NEWITEMCODE")), Nothing, LocalItemCode) <> 0 Then
                        errormsg = "Impossible de créer l'article " & CStr(ItemValue.Item("NEWITEMCODE")) & " : " & SharedTools_ImportArticle.LastImportErrors
                        GoTo ExitFunct
                    End If
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("UpdateGenericItems : Création d'article depuis base référence : " & LocalItemCode & " : Effectuée", 5)
                Else
                    LocalItemCode = CStr(PriceForm.Fields.Item(0).Value)

                End If
                ' The resolved local code replaces NEWITEMCODE when the two differ other than by
                ' case, for example when the match was made through U_SYMETIX_DVT_ItemCode.
                If ItemValue.Item("NEWITEMCODE").ToString.ToUpper <> LocalItemCode.ToUpper Then
                    ItemValue.Remove("NEWITEMCODE")
                    ItemValue.Add("NEWITEMCODE", LocalItemCode)
                End If

            Next

            FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Lecture de l'appel d'offre")
            LinkList = New Collection
            SQLString = "''"
            Dim BaseXmlDocs As New Hashtable
            Dim AddXmlDoc As System.Xml.XmlDocument
            ' Phase 1 only reads. This oPurchaseQuotations object is changed in memory and
            ' exported, never saved, and a fresh copy is fetched for phase 2.
            Dim XmlinOQUTs As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations)
            SBOTools.AddLog("UpdateGenericItems : Traitement AO (docEntry='" & ParentDocKey & "') ", 4)
            SBOTools.AddLog("UpdateGenericItems : Ouverture Appel d'offre (Phase 1 : Lecture et modifications)", 4)
            If Not XmlinOQUTs.GetByKey(CInt(ParentDocKey)) Then
                errormsg = "Impossible d'acceder à l'appel d'offre"
                GoTo ExitFunct

            End If


            ' MaxLineNum starts at the line count and rises to the highest LineNum, so the
            ' LineNums given in phase 3 start above every existing line.
            Dim MaxLineNum As Integer = XmlinOQUTs.Lines.Count
            Dim XmlinOQUT As New System.Xml.XmlDocument
            Dim CloseLine As New Hashtable
            Dim NewlineNum As Integer = 0
            With XmlinOQUTs.Lines
                SBOTools.AddLog("UpdateGenericItems : Lecture et modifications de l'Appel d'offre ", 4)

                For i As Integer = 0 To .Count - 1
                    .SetCurrentLine(i)
                    If MaxLineNum < .LineNum Then
                        MaxLineNum = .LineNum
                    End If
                    ' Closed lines stay out of the rebuild. They are recorded in CloseLine,
                    ' deleted from this in-memory copy before export, and left untouched on the
                    ' real document.
                    If .LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then

                        ' For a line in the map, its @MG2S_LINEID_HA update is queued and its ID
                        ' is added to SQLString. SQLString starts with a literal, so the later IN
                        ' list is never empty.
                        If ItemForUpdate.ContainsKey(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString) Then
                            Dim ItemValue As Hashtable = CType(ItemForUpdate.Item(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString), Hashtable)
                            LinkList.Add("Update ""@MG2S_LINEID_HA"" set ""U_ItemCode""='" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "' Where ""U_MG2S_LineID""='" & StrClean(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString, False) & "'")
                            SQLString += ",'" & StrClean(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString, False) & "'"
                            SBOTools.AddLog("UpdateGenericItems : Ligne " & .LineNum.ToString & " ; Nouvel article : " & CStr(ItemValue.Item("NEWITEMCODE")), 5)
                            ' The item code and description are replaced on the in-memory line
                            ' before its quantities are converted.
                            .ItemCode = CStr(ItemValue.Item("NEWITEMCODE"))
                            .ItemDescription = CStr(ItemValue.Item("NEWITEMNAME"))
                            Dim UnitPrice As Double = .UnitPrice
                            Dim RequiredQuantity As Double = .RequiredQuantity
                            Dim Quantity As Double = .Quantity
                            Dim pMeasureUnit As String = .MeasureUnit
                            Dim pUoMEntry As String = .UoMEntry
                            Dim unitMsr As Double = .UnitsOfMeasurment
                            ' UseBaseUnits is True when the line's UseBaseUnits flag is tNO, so
                            ' the line counts in a unit of UnitsOfMeasurment stock units.
                            ' Quantities go to stock units, are multiplied by CONVERSION, and then
                            ' go back into the new item's purchase unit. For example, 5 units of
                            ' 12 at 24 become 60 at 2; with CONVERSION 1 and a new NumInBuy of 6
                            ' they become 10 units at 12, inventory quantity 60.
                            Dim UseBaseUnits As Boolean = (.UseBaseUnits = SAPbobsCOM.BoYesNoEnum.tNO)
                            If UseBaseUnits Then
                                Quantity = Quantity * unitMsr
                                UnitPrice = UnitPrice / unitMsr
                                RequiredQuantity = RequiredQuantity * unitMsr
                            End If

                            Quantity = Quantity * ItemValue.Item("CONVERSION")
                            RequiredQuantity = RequiredQuantity * ItemValue.Item("CONVERSION")
                            UnitPrice = UnitPrice / ItemValue.Item("CONVERSION")
                            ' Purchase data come from OITM for the resolved code. When the item is
                            ' not found, the old unit values are kept.
                            PriceFormTmp.DoQuery("Select ""NumInBuy"",""BuyUnitMsr"",""UserText"", ""UgpEntry"", Coalesce(""PUoMEntry"", -1) ""PUoMEntry"" from OITM where ""ItemCode""='" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "'")
                            If Not PriceFormTmp.EoF Then
                                .UserFields.Fields.Item("U_IXVINOR_DVT_DESC").Value = PriceFormTmp.Fields.Item(2).Value.ToString
                                pMeasureUnit = PriceFormTmp.Fields.Item(1).Value.ToString
                                pUoMEntry = CStr(PriceFormTmp.Fields.Item("PUoMEntry").Value)
                                unitMsr = PriceFormTmp.Fields.Item(0).Value
                            End If

                            If UseBaseUnits Then
                                .UoMEntry = CInt(pUoMEntry)
                                .UnitsOfMeasurment = unitMsr
                                .MeasureUnit = pMeasureUnit
                                .UnitPrice = UnitPrice * unitMsr
                                .Quantity = Quantity / unitMsr
                                .RequiredQuantity = RequiredQuantity / unitMsr

                                .InventoryQuantity = .Quantity * unitMsr
                            Else
                                ' A line already in base units keeps the converted quantity and
                                ' price directly. RequiredQuantity is read from Stockreqquantity
                                ' through late binding.
                                .UnitPrice = UnitPrice
                                .Quantity = Quantity
                                .RequiredQuantity = CObj(XmlinOQUTs.Lines).Stockreqquantity
                                .InventoryQuantity = .Quantity
                            End If

                        End If

                        NewlineNum += 1
                    Else
                        CloseLine.Add(.LineNum, "")
                    End If
                Next

                SBOTools.AddLog("UpdateGenericItems : Suppression des lignes cloturées de l'appel d'offre", 4)
                ' Each closed LineNum is deleted by scanning for its current position, because
                ' positions shift after every deletion.
                For Each lnid As Integer In CloseLine.Keys
                    For i As Integer = 0 To .Count - 1
                        .SetCurrentLine(i)
                        If .LineNum = lnid Then
                            .Delete()
                            Exit For
                        End If
                    Next
                Next
                SBOTools.AddLog("UpdateGenericItems : Sauvegarde XML des lignes l'appel d'offre", 4)
                ' The snapshot therefore holds only the open lines, with their new items and
                ' converted quantities.
                XmlinOQUT.InnerXml = XmlinOQUTs.GetAsXML()

            End With
            FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Lecture du/des devis ")
            ' Returns the type-23 sales quotations holding a line linked to any swapped purchase
            ' line. Each DocEntry appears once because it is filtered through IN.
            PriceForm.DoQuery("Select ""DocEntry"" from OQUT where ""DocEntry"" in (Select ""U_DocEntry"" from ""@MG2S_LINEID_HA"" where ""U_DocType""='23' and ""U_MG2S_LineID"" in (Select ""U_LineID_Vte"" from ""@MG2S_LINKS"" where ""U_LineID_Ach"" in (" & SQLString & ") group by ""U_LineID_Vte""))")

            While Not PriceForm.EoF
                Dim NewXmlOQUTs As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                Dim NewBaseDevEntry As String = PriceForm.Fields.Item(0).Value.ToString
                Dim UpdateItem As Boolean
                UpdateItem = False
                AddXmlDoc = New System.Xml.XmlDocument
                SBOTools.AddLog("UpdateGenericItems : Traitement du devis DocEntry = " & NewBaseDevEntry, 4)
                If Not NewXmlOQUTs.GetByKey(CInt(NewBaseDevEntry)) Then
                    errormsg = "Impossible d'accéder au devis."
                    GoTo ExitFunct

                End If
                SBOTools.AddLog("UpdateGenericItems : Lecture et modifications du devis ", 4)
                With NewXmlOQUTs.Lines
                    For i As Integer = 0 To .Count - 1
                        .SetCurrentLine(i)
                        ' A line is changed only when its new item is found in OITM. UpdateItem
                        ' records that at least one line was changed, and only such quotations are
                        ' kept in BaseXmlDocs for rebuilding.
                        If ItemForUpdate.ContainsKey(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString) Then
                            Dim ItemValue As Hashtable = CType(ItemForUpdate.Item(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString), Hashtable)
                            PriceFormTmp.DoQuery("Select ""ItemCode"", ""ItemName"", OITM.""NumInSale"",OITM.""SalUnitMsr"",OITM.""UserText"", Coalesce(""SUoMEntry"", -1) ""SUoMEntry"" from OITM where ""ItemCode""='" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "'")
                            If Not PriceFormTmp.EoF Then
                                UpdateItem = True
                                LinkList.Add("Update ""@MG2S_LINEID_HA"" set ""U_ItemCode""='" & StrClean(CStr(ItemValue.Item("NEWITEMCODE")), False) & "' Where ""U_MG2S_LineID""='" & StrClean(.UserFields.Fields.Item("U_MG2S_IDLine").Value.ToString, False) & "'")
                                SBOTools.AddLog("UpdateGenericItems : Ligne " & .LineNum.ToString & " ; Nouvel article : " & CStr(ItemValue.Item("NEWITEMCODE")), 5)

                                .ItemCode = CStr(ItemValue.Item("NEWITEMCODE"))
                                .ItemDescription = CStr(ItemValue.Item("NEWITEMNAME"))
                                .UserFields.Fields.Item("U_IXVINOR_DVT_DESC").Value = PriceFormTmp.Fields.Item("UserText").Value.ToString


                                Dim UnitPrice As Double = .UnitPrice
                                Dim Quantity As Double = .Quantity
                                Dim unitMsr As Double = .UnitsOfMeasurment
                                Dim pMeasureUnit As String = .MeasureUnit
                                Dim pUoMEntry As Double = .UoMEntry

                                ' This is the same conversion as on the purchase side, but into
                                ' the new item's sales unit (NumInSale, SalUnitMsr, SUoMEntry) and
                                ' without RequiredQuantity.
                                Dim UseBaseUnits As Boolean = (.UseBaseUnits = SAPbobsCOM.BoYesNoEnum.tNO)

                                If UseBaseUnits Then
                                    Quantity = Quantity * unitMsr
                                    UnitPrice = UnitPrice / unitMsr
                                End If
                                Quantity = Quantity * ItemValue.Item("CONVERSION")
                                UnitPrice = UnitPrice / ItemValue.Item("CONVERSION")
                                pMeasureUnit = PriceFormTmp.Fields.Item("SalUnitMsr").Value.ToString
                                unitMsr = PriceFormTmp.Fields.Item("NumInSale").Value
                                pUoMEntry = PriceFormTmp.Fields.Item("SUoMEntry").Value

                                If UseBaseUnits Then
                                    .UoMEntry = pUoMEntry
                                    .UnitsOfMeasurment = unitMsr
                                    .MeasureUnit = pMeasureUnit
                                    .UnitPrice = UnitPrice * unitMsr
                                    .Quantity = Quantity / unitMsr
                                    .InventoryQuantity = .Quantity * unitMsr
                                Else
                                    .UnitPrice = UnitPrice
                                    .Quantity = Quantity
                                    .InventoryQuantity = .Quantity
                                End If

                            End If

                        End If
                    Next
                    ' The snapshot is taken even when no line changed, but it is kept only when
                    ' UpdateItem is True.
                    AddXmlDoc.InnerXml = NewXmlOQUTs.GetAsXML()

                    If Not UpdateItem Then
                        SBOTools.AddLog("UpdateGenericItems : Fin de lecture du devis (Pas de MAJ d'articles) DocEntry = " & NewBaseDevEntry, 4)
                    Else
                        SBOTools.AddLog("UpdateGenericItems : Fin de lecture du devis (MAJ d'articles) DocEntry = " & NewBaseDevEntry, 4)
                        BaseXmlDocs.Add(NewBaseDevEntry, AddXmlDoc)
                    End If

                    PriceForm.MoveNext()
                End With


            End While


            FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour de l'appel d'offre (1/3)")
            SBOTools.AddLog("UpdateGenericItems : Ouverture Appel d'offre (Phase 2 : Suppression lignes)", 4)

            ' Phase 2 starts from a fresh copy of the saved document, not from the in-memory copy
            ' changed in phase 1.
            XmlinOQUTs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations)
            If Not XmlinOQUTs.GetByKey(CInt(ParentDocKey)) Then
                errormsg = "Impossible d'acceder à l'appel d'offre"
                GoTo ExitFunct
            End If

            With XmlinOQUTs.Lines
                Dim i As Integer = 0

                SBOTools.AddLog("UpdateGenericItems : Suppression de toutes les lignes en cours sauf une, sauf lignes cloturés", 4)
                ' Deletes open lines from the front until only the closed lines and one open line
                ' are left. With 2 closed and 4 open lines, the loop stops at 3 lines. The
                ' remaining open line is a placeholder that phase 4 deletes once the rebuilt lines
                ' are in.
                While .Count > 1 AndAlso .Count > CloseLine.Count + 1
                    .SetCurrentLine(i)
                    If .LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                        .Delete()

                    Else
                        i += 1
                    End If
                End While

            End With

            SBOTools.AddLog("UpdateGenericItems : Open Transaction", 4)
            ' The shared transaction starts here. The phase 2 save and everything after it,
            ' including the sales quotations and the link updates, roll back together through
            ' ExitFunct. Before this point only imported items have been written.
            SBOTools.StartTransaction()

            SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 2", 4)
            If XmlinOQUTs.Update() <> 0 Then
                errormsg = "Erreur en mise à jour de l'appel d'offre : " & sbocomp.GetLastErrorDescription
                GoTo ExitFunct
            End If

            FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour de l'appel d'offre (2/3)")


            SBOTools.AddLog("UpdateGenericItems : Ouverture Appel d'offre (Phase 3 : Insertion lignes)", 4)
            If XmlinOQUTs.GetByKey(CInt(ParentDocKey)) Then
                SBOTools.AddLog("UpdateGenericItems : MAJ XML / Document_lines", 5)

                Dim NewLineNums As Hashtable = New Hashtable

                Dim compteur As Integer = 1

                For Each node As System.Xml.XmlNode In XmlinOQUT.SelectSingleNode("//BOM/BO/Document_Lines")
                    NewLineNums.Add(node.SelectSingleNode("LineNum").InnerText, MaxLineNum + compteur)
                    node.SelectSingleNode("LineNum").InnerText = Str(compteur + MaxLineNum)
                    compteur += 1
                Next

                Dim XmlMAJOQUT As System.Xml.XmlDocument
                XmlMAJOQUT = New System.Xml.XmlDocument
                ' The current document (closed lines plus the placeholder) is exported, read-only
                ' nodes are stripped from both documents, and the snapshot lines are appended
                ' after the current ones.
                XmlMAJOQUT.InnerXml = XmlinOQUTs.GetAsXML()

                SBOTools.XMLRemoveReadOnly(XmlMAJOQUT, "SAPbobsCOM.Documents", "/BOM/BO", Nothing)
                SBOTools.XMLRemoveReadOnly(XmlinOQUT, "SAPbobsCOM.Documents", "/BOM/BO", Nothing)
                Dim RefNode As System.Xml.XmlNode = XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_Lines")
                RefNode.InnerXml = RefNode.InnerXml & XmlinOQUT.SelectSingleNode("//BOM/BO/Document_Lines").InnerXml
                Dim LocalAddOQUTs As System.Xml.XmlElement = Nothing
                Dim BaseAddOQUTs As System.Xml.XmlElement = Nothing
                SBOTools.AddLog("UpdateGenericItems : MAJ XML / Document_LinesAdditionalExpenses", 5)
                For Each Node As System.Xml.XmlNode In XmlMAJOQUT.SelectSingleNode("//BOM/BO")
                    If Node.Name = "Document_LinesAdditionalExpenses" Then
                        LocalAddOQUTs = Node
                        Exit For
                    End If
                Next
                For Each Node As System.Xml.XmlNode In XmlinOQUT.SelectSingleNode("//BOM/BO")
                    If Node.Name = "Document_LinesAdditionalExpenses" Then
                        BaseAddOQUTs = Node
                        Exit For
                    End If
                Next

                ' If the snapshot has line expenses and the current document has no expenses node,
                ' one is created right after Document_Lines. The snapshot's expense rows are then
                ' moved to the new LineNums and appended.
                If Not BaseAddOQUTs Is Nothing AndAlso LocalAddOQUTs Is Nothing Then
                    LocalAddOQUTs = CType(XmlMAJOQUT.CreateNode(Xml.XmlNodeType.Element, "Document_LinesAdditionalExpenses", ""), System.Xml.XmlElement)
                    XmlMAJOQUT.SelectSingleNode("//BOM/BO").InsertAfter(LocalAddOQUTs, XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_Lines"))
                End If

                If Not BaseAddOQUTs Is Nothing Then
                    For Each LockDev2Node As System.Xml.XmlNode In BaseAddOQUTs
                        LockDev2Node.SelectSingleNode("LineNumber").InnerText = Str(NewLineNums.Item(LockDev2Node.SelectSingleNode("LineNumber").InnerText))
                    Next

                    RefNode = XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_LinesAdditionalExpenses")
                    RefNode.InnerXml = RefNode.InnerXml & XmlinOQUT.SelectSingleNode("//BOM/BO/Document_LinesAdditionalExpenses").InnerXml
                End If



                ' TaxTotal is removed from every line node before ReadXml, including the closed
                ' lines and the placeholder.
                For Each RemoveNode As System.Xml.XmlNode In XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_Lines")
                    RemoveNode.RemoveChild(RemoveNode.SelectSingleNode("TaxTotal"))
                Next
                SBOTools.AddLog("UpdateGenericItems : MAJ XML / ReadXml", 5)
                ' ReadXml loads the merged XML into the business object, and
                ' SBOTools.DI.Documents.Update saves it.
                XmlinOQUTs.Browser.ReadXml(XmlMAJOQUT.InnerXml, 0)

                SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 3", 4)
                If SBOTools.DI.Documents.Update(XmlinOQUTs, False) <> 0 Then
                    errormsg = "Erreur en mise à jour de l'appel d'offre : " & sbocomp.GetLastErrorDescription
                    GoTo ExitFunct
                End If
                FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour de l'appel d'offre (3/3)")
                SBOTools.AddLog("UpdateGenericItems : Ouverture Appel d'offre (Phase 4 : suppression 1° lignes en cours)", 4)

                ' Phase 4 deletes the first open line by position. The rebuilt lines were appended
                ' after the placeholder.
                If XmlinOQUTs.GetByKey(CInt(ParentDocKey)) Then


                    With XmlinOQUTs.Lines

                        For i As Integer = 0 To .Count - 1
                            .SetCurrentLine(i)
                            If .LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then

                                .Delete()
                                Exit For


                            End If
                        Next

                    End With

                    SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 4", 4)
                    If XmlinOQUTs.Update() <> 0 Then
                        errormsg = "Erreur en mise à jour de l'appel d'offre : " & sbocomp.GetLastErrorDescription
                        GoTo ExitFunct
                    End If

                Else
                    errormsg = "Impossible d'accéder à l'appel d'offre."
                    GoTo ExitFunct
                End If
            Else
                errormsg = "Impossible d'accéder à l'appel d'offre."
                GoTo ExitFunct
            End If
            SBOTools.AddLog("UpdateGenericItems : Fin du traitement AO = " & ParentDocKey, 4)

            SBOTools.AddLog("UpdateGenericItems : Début du traitement des devis liés", 4)
            ' Each rebuilt sales quotation goes through the same phases 2 to 4 as the purchase
            ' quotation, inside the same transaction.
            For Each NewIntDevEntry As String In BaseXmlDocs.Keys
                Dim NewXml As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                Dim RefXmlNode As System.Xml.XmlDocument
                RefXmlNode = CType(BaseXmlDocs.Item(NewIntDevEntry), System.Xml.XmlDocument)

                FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour du devis (1/3)")
                SBOTools.AddLog("UpdateGenericItems : Ouverture devis (Phase 2 : Suppression lignes)", 4)
                NewXml = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                If Not NewXml.GetByKey(CInt(NewIntDevEntry)) Then
                    errormsg = "Impossible d'accéder au devis."
                    GoTo ExitFunct
                End If
                PriceFormTmp.DoQuery("Select Max(""LineNum"")-Min(""LineNum"") from QUT1 where ""DocEntry""=" & NewIntDevEntry)
                If Not PriceFormTmp.EoF Then
                    NbLineInDevis = CInt(PriceFormTmp.Fields.Item(0).Value)
                End If
                With NewXml.Lines
                    SBOTools.AddLog("UpdateGenericItems : Suppression de toutes les lignes sauf une", 4)
                    ' Lines are always deleted at position 0 until one remains, so the last line
                    ' in order becomes the placeholder.
                    While .Count > 1

                        .SetCurrentLine(0)

                        If .LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then

                            .Delete()

                        Else
                            ' A line closed since the window was loaded: items cannot be changed,
                            ' as for a quotation already partly closed at load.
                            errormsg = "Le devis n°" & NewXml.DocNum & " est partiellement cloturé. Il n'est pas possible de modifier les articles."
                            GoTo ExitFunct
                        End If


                    End While
                End With
                SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 2", 4)
                If NewXml.Update() <> 0 Then
                    errormsg = "Erreur en mise à jour du devis : " & sbocomp.GetLastErrorDescription
                    GoTo ExitFunct
                End If

                FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour du devis (2/3)")
                SBOTools.AddLog("UpdateGenericItems : Ouverture Devis (Phase 3 : Insertion lignes)", 4)


                If NewXml.GetByKey(CInt(NewIntDevEntry)) Then
                    SBOTools.AddLog("UpdateGenericItems : MAJ XML / Document_lines", 5)
                    ' No old-to-new map is kept on this side. Lines and expense rows are shifted
                    ' by the same offset, so their LineNumber references still match.
                    For Each node As System.Xml.XmlNode In RefXmlNode.SelectSingleNode("//BOM/BO/Document_Lines")
                        node.SelectSingleNode("LineNum").InnerText = Str(xVal(node.SelectSingleNode("LineNum").InnerText) + 1 + NbLineInDevis)
                    Next


                    Dim XmlMAJOQUT As System.Xml.XmlDocument = New System.Xml.XmlDocument
                    XmlMAJOQUT.InnerXml = NewXml.GetAsXML()
                    SBOTools.XMLRemoveReadOnly(XmlMAJOQUT, "SAPbobsCOM.Documents", "/BOM/BO", Nothing)
                    SBOTools.XMLRemoveReadOnly(RefXmlNode, "SAPbobsCOM.Documents", "/BOM/BO", Nothing)
                    Dim RefNode As System.Xml.XmlNode = XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_Lines")
                    RefNode.InnerXml = RefNode.InnerXml & RefXmlNode.SelectSingleNode("//BOM/BO/Document_Lines").InnerXml
                    Dim LocalAddOQUTs As System.Xml.XmlElement = Nothing
                    Dim BaseAddOQUTs As System.Xml.XmlElement = Nothing
                    SBOTools.AddLog("UpdateGenericItems : MAJ XML / Document_LinesAdditionalExpenses", 5)
                    For Each Node As System.Xml.XmlNode In XmlMAJOQUT.SelectSingleNode("//BOM/BO")
                        If Node.Name = "Document_LinesAdditionalExpenses" Then
                            LocalAddOQUTs = Node
                            Exit For
                        End If
                    Next
                    For Each Node As System.Xml.XmlNode In RefXmlNode.SelectSingleNode("//BOM/BO")
                        If Node.Name = "Document_LinesAdditionalExpenses" Then
                            BaseAddOQUTs = Node
                            Exit For
                        End If
                    Next

                    If Not BaseAddOQUTs Is Nothing AndAlso LocalAddOQUTs Is Nothing Then
                        LocalAddOQUTs = CType(XmlMAJOQUT.CreateNode(Xml.XmlNodeType.Element, "Document_LinesAdditionalExpenses", ""), System.Xml.XmlElement)
                        XmlMAJOQUT.SelectSingleNode("//BOM/BO").InsertAfter(LocalAddOQUTs, XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_Lines"))
                    End If

                    If Not BaseAddOQUTs Is Nothing Then
                        For Each LockDev2Node As System.Xml.XmlNode In BaseAddOQUTs
                            LockDev2Node.SelectSingleNode("LineNumber").InnerText = Str(xVal(LockDev2Node.SelectSingleNode("LineNumber").InnerText) + 1 + NbLineInDevis)
                        Next

                        RefNode = XmlMAJOQUT.SelectSingleNode("//BOM/BO/Document_LinesAdditionalExpenses")
                        RefNode.InnerXml = RefNode.InnerXml & RefXmlNode.SelectSingleNode("//BOM/BO/Document_LinesAdditionalExpenses").InnerXml
                    End If

                    SBOTools.AddLog("UpdateGenericItems : MAJ XML / ReadXml", 5)
                    NewXml.Browser.ReadXml(XmlMAJOQUT.InnerXml, 0)

                    SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 3", 4)
                    If SBOTools.DI.Documents.Update(NewXml, False) <> 0 Then
                        errormsg = "Erreur en mise à jour du devis : " & sbocomp.GetLastErrorDescription
                        GoTo ExitFunct
                    End If

                    FrmWait.SetMessage("1 de 2 : Remplacement des articles en cours ... " & vbNewLine & "Mise à jour du devis (3/3)")
                    SBOTools.AddLog("UpdateGenericItems : Ouverture Devis (Phase 4 : suppression 1° lignes en cours)", 4)

                    If NewXml.GetByKey(CInt(NewIntDevEntry)) Then

                        With NewXml.Lines
                            For i As Integer = 0 To .Count - 1
                                .SetCurrentLine(i)
                                If .LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                                    .Delete()
                                    Exit For
                                End If
                            Next
                        End With

                        SBOTools.AddLog("UpdateGenericItems : Mise à jour Phase 4", 4)
                        If NewXml.Update() <> 0 Then
                            errormsg = "Erreur en mise à jour du devis : " & sbocomp.GetLastErrorDescription
                            GoTo ExitFunct
                        End If

                    Else
                        errormsg = "Impossible d'accéder au devis."
                        GoTo ExitFunct
                    End If
                Else
                    errormsg = "Impossible d'accéder au devis."
                    GoTo ExitFunct
                End If
                SBOTools.AddLog("UpdateGenericItems : Fin du traitement devis = " & ParentDocKey, 4)

            Next
            SBOTools.AddLog("UpdateGenericItems : Fin du traitement des devis liés", 4)

            SBOTools.AddLog("UpdateGenericItems : Mise à jour des liens", 4)
            ' The link updates queued for both kinds of document run last and inside the
            ' transaction, so item codes in @MG2S_LINEID_HA change only together with the rebuilt
            ' documents.
            For Each RqTxt As String In LinkList
                PriceForm.DoQuery(RqTxt)
            Next
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            SBOTools.AddLog("UpdateGenericItems : Fin (COMMIT)", 3)


        Catch ex As Exception
            errormsg = ex.Message
            GoTo ExitFunct

        End Try

        ' On success the function leaves here with the True set at its start; only failures reach
        ' ExitFunct.
        Exit Function
ExitFunct:
        ' Rolls back only when a transaction is open, which also covers a failed item import. The
        ' error is then shown and False is returned.
        If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

        SBOTools.AddLog("UpdateGenericItems : Fin (ROLLBACK)", 1)
        SBOTools.SetStatusBarMessage(errormsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        Return False
    End Function
    Private Class PurchaseInfos
        Private PurPriceSto As Double
        Private PurFraisSto As Double
        Private purchaseQteInStock As Double
        Private Rate As Double
        Private Devise As String
        Private CardCode As String
        Private CardName As String
        Private IDLine As String
        Private linkedDocKey As String
        ''' <summary>
        ''' Shared by all instances and windows. DoValidation clears it after loading each quotation
        ''' and runs it when saving that quotation.
        ''' </summary>
        Public Shared FlushToTableSQL As New Collection
        ''' <summary>
        ''' With exactly one StatutHA OK row, its values are taken whatever its DocEntry. With none
        ''' or several rows, only a row whose DocEntry equals ParentDocKey is used, the last one if
        ''' more than one matches. With no match, price, freight, quantity and rate end at 0 and the
        ''' supplier fields stay empty.
        ''' </summary>
        Public Sub New(IDLine As String, ByRef ParentDocKey As String)
            Dim rst As SAPbobsCOM.Recordset

            rst = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)

            rst.DoQuery("Select * from ""MG2S_DVTC_vwACHATS""(0,'" & StrClean(IDLine, False) & "')  V where ""StatutHA""='OK' ")

            Me.IDLine = IDLine


            If rst.RecordCount = 1 Then

                purchaseQteInStock = CType(rst.Fields.Item("Quantity").Value, Double)
                ' UseBaseUn N means Quantity is counted in purchase units, so it is multiplied by
                ' NumPerMsr: 5 × 12 = 60.
                If rst.Fields.Item("UseBaseUn").Value = "N" Then purchaseQteInStock = CType(purchaseQteInStock * rst.Fields.Item("NumPerMsr").Value, Double)
                PurPriceSto = CType(rst.Fields.Item("U_MG2S_PrixHA").Value, Double)
                PurFraisSto = CType(rst.Fields.Item("U_MG2S_FraisHA").Value, Double)
                Devise = CType(rst.Fields.Item("U_MG2S_DeviseHA").Value, String)
                CardCode = CType(rst.Fields.Item("CardCode").Value, String)
                CardName = CType(rst.Fields.Item("CardName").Value, String)
                Rate = CType(rst.Fields.Item("DocRate").Value, Double)

            Else
                Dim qte As Double = 0
                Dim UMgén As SAPbobsCOM.BoYesNoEnum
                Dim UmAchat As String

                Dim Frgn As Double = 0
                Dim Rt As Double = 1
                PurPriceSto = 0
                PurFraisSto = 0
                UmAchat = ""
                CardCode = ""
                CardName = ""
                While Not rst.EoF

                    If rst.Fields.Item("DocEntry").Value = ParentDocKey Then
                        PurPriceSto = CType(rst.Fields.Item("U_MG2S_PrixHA").Value, Double)
                        Devise = CType(rst.Fields.Item("U_MG2S_DeviseHA").Value, String)
                        PurFraisSto = CType(rst.Fields.Item("U_MG2S_FraisHA").Value, Double)
                        CardCode = CType(rst.Fields.Item("CardCode").Value, String)
                        Frgn = CType(rst.Fields.Item("DocRate").Value, Double)
                        qte = CType(rst.Fields.Item("Quantity").Value, Double)
                        Rt = CType(rst.Fields.Item("NumPerMsr").Value, Double)
                        UMgén = IIf(rst.Fields.Item("UseBaseUn").Value = "N", SAPbobsCOM.BoYesNoEnum.tNO, SAPbobsCOM.BoYesNoEnum.tYES)
                        UmAchat = CType(rst.Fields.Item("UnitMsr").Value, String)
                        CardName = CType(rst.Fields.Item("CardName").Value, String)
                    End If

                    rst.MoveNext()

                End While

                purchaseQteInStock = qte
                If UMgén = SAPbobsCOM.BoYesNoEnum.tNO Then
                    purchaseQteInStock = purchaseQteInStock * Rt
                End If

                Rate = Frgn
            End If



        End Sub
        ''' <summary>
        ''' For a line counted in a unit of UnitsOfMeasurment stock units, the quantity is divided
        ''' by that factor and the per-unit price and freight are multiplied by it: 60 at 2 with a
        ''' factor of 12 becomes 5 at 24. Currency, supplier and rate are copied, StatutHA becomes
        ''' AR, and the line quantity is replaced. DoValidation saves the document later.
        ''' </summary>
        Public Sub FlushToLine(ByRef Lines As SAPbobsCOM.Document_Lines)
            Dim lineQte As Double = purchaseQteInStock
            If Lines.UseBaseUnits = SAPbobsCOM.BoYesNoEnum.tNO Then
                lineQte = lineQte / Lines.UnitsOfMeasurment
                PurPriceSto = PurPriceSto * Lines.UnitsOfMeasurment
                PurFraisSto = PurFraisSto * Lines.UnitsOfMeasurment
            End If
            Lines.UserFields.Fields.Item("U_MG2S_DeviseHA").Value = Devise
            Lines.UserFields.Fields.Item("U_MG2S_PrixHA").Value = PurPriceSto
            Lines.UserFields.Fields.Item("U_MG2S_FraisHA").Value = PurFraisSto
            Lines.UserFields.Fields.Item("U_MG2S_Four").Value = CardCode
            Lines.UserFields.Fields.Item("U_MG2S_FourName").Value = CardName
            Lines.UserFields.Fields.Item("U_MG2S_Rate").Value = Rate
            Lines.UserFields.Fields.Item("U_MG2S_StatutHA").Value = "AR"
            Lines.Quantity = lineQte

        End Sub
        Public Sub PrepareFlushToTable()
            Dim rst As SAPbobsCOM.Recordset

            rst = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
            rst.DoQuery("Select * from  ""@MG2S_DVTC_LACHL"" where  ""U_MG2S_IDLine"" = '" & StrClean(IDLine, False) & "'")

            While Not rst.EoF

                Dim lineQte As Double = purchaseQteInStock
                lineQte = lineQte / rst.Fields.Item("U_NumPerMsr").Value
                PurPriceSto = PurPriceSto * rst.Fields.Item("U_NumPerMsr").Value
                PurFraisSto = PurFraisSto * rst.Fields.Item("U_NumPerMsr").Value
                Dim tmpStr As String = "Update ""@MG2S_DVTC_LACHL"" Set ""U_MG2S_DeviseHA""= '" & StrClean(Devise, False) & "', ""U_MG2S_PrixHA""= " & ValClean(PurPriceSto, False, True) & ", ""U_MG2S_FraisHA""= " & ValClean(PurFraisSto, False, True) & ", ""U_MG2S_Four""= '" & StrClean(CardCode, False) & "', ""U_MG2S_FourName""= '" & StrClean(CardName, False) & "', ""U_MG2S_Rate""= " & ValClean(Rate, False, True) & ", ""U_MG2S_StatutHA""= 'AR', ""U_Quantity"" = " & ValClean(lineQte, False, True) & " Where ""Code"" = '" & StrClean(rst.Fields.Item("Code").Value.ToString, False) & "' "
                FlushToTableSQL.Add(tmpStr)
                rst.MoveNext()

            End While

        End Sub

        ''' <summary>
        ''' Runs every queued statement in order and returns True. The first failure is logged and
        ''' returns False, after the earlier statements have already run. The queue is not cleared
        ''' here; DoValidation clears it.
        ''' </summary>
        Public Shared Function FlushToTable() As Boolean


            Try
                Dim rst As SAPbobsCOM.Recordset
                Dim sSQL As String
                rst = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oRecordset)
                For Each sSQL In FlushToTableSQL
                    rst.DoQuery(sSQL)
                Next

                Return True

            Catch ex As Exception
                SBOTools.AddLog("Impossible de mettre à jour les achats liés du devis : " & ex.Message, 0)
                Return False
            End Try

        End Function

    End Class

End Class
