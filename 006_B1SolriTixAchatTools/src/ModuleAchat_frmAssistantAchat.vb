' Opens a purchase assistant for a saved sales quotation or sales order. Form_Load reads the
' parent document from the caller's form, checks that it exists and is saved, and repairs line-ID
' links on open purchase orders and on the parent. It then runs PreCheckAssistantAchat and builds
' the assistant from its .srf layout, filling its combos, grid wrappers and choose-from-lists.
' PreCheckAssistantAchat fixes supplier codes on parent lines, warns about quantity gaps, imports
' missing linked items and aligns item codes in @MG2S_DVTC_LACHL. A False result stops loading
' before any form exists. ParentDocType and ParentDocNum must be set before ParentDocEntry is
' read, because that property caches its first lookup.
Imports MG2S_ClassLib
Imports MG2S_SBOClass
Imports System.Threading
Imports System.Xml
Imports B1_SolriTix_BaseRefLib
Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms
    ''' <summary>
    ''' This is shared by all instances so that each assistant opened gets its own FormUID, such as
    ''' IXVINOR_FAssAch0 and then IXVINOR_FAssAch1.
    ''' </summary>
    Private Shared TypeCount As Integer = 0
    ''' <summary>
    ''' UID of the sales form the assistant was opened from. Form_Load closes that form once the
    ''' document passes the status check.
    ''' </summary>
    Private ParentFormUID As String
    Private ParentDocNum As String
    Private _parentDocEntry As String = Nothing
    ''' <summary>
    ''' "23" when the calling form's TypeEx is "149", otherwise "17". It chooses the header table in
    ''' ParentDocEntry and the purchase target types offered in Form_Load.
    ''' </summary>
    Private ParentDocType As String
    ''' <summary>
    ''' Looks up the parent's DocEntry from its DocNum, in OQUT for type "23" and in ORDR otherwise,
    ''' and caches it in _parentDocEntry. While the cached value is Nothing, every read queries
    ''' again, so ParentDocType and ParentDocNum must already be set.
    ''' </summary>
    Private ReadOnly Property ParentDocEntry As String
        Get
            If _parentDocEntry Is Nothing Then
                _parentDocEntry = SBOTools.GetSelect("SELECT ""DocEntry"" from " & IIf(ParentDocType = "23", "OQUT", "ORDR") & " where ""DocNum""='" & Objets.StrClean(ParentDocNum, False) & "'")
            End If
            Return _parentDocEntry
        End Get
    End Property
    Private ZeGridVtes As SAPbouiCOM.Grid
    ''' <summary>
    ''' Each wrapper receives field types per column title in Form_Load. The titles differ between
    ''' grids, for example "Qte en Vente" on the sales grid and "Qte en vente" on the purchase grid.
    ''' </summary>
    Private DtVte As SBOTools.UI.DataTable = Nothing
    Private ZeGridAchats As SAPbouiCOM.Grid
    Private DtAchat As SBOTools.UI.DataTable = Nothing
    Private ZeGridDetailsAchats As SAPbouiCOM.Grid
    Private DtDetatilAchat As SBOTools.UI.DataTable = Nothing
    Private ColDocuments As New Hashtable
    ''' <summary>
    ''' Set only when an order offers more than one purchase document type, which leaves the target
    ''' type combo editable.
    ''' </summary>
    Private AllowSelectTargetType As Boolean = False
    Private WithEvents frmSel As frmSelect
    Private ListOfLine As String = "'ABC'"
    Private TrdUpdate As System.Threading.Thread
    Private PaneLevel As Integer = -1

    ''' <summary>
    ''' Expects pformUid to be a loaded sales quotation or order form. Any exception is shown in the
    ''' status bar, and a form that was already created is unfrozen afterwards.
    ''' </summary>
    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")
        Try

            Dim oXMLDoc As Xml.XmlDocument
            oXMLDoc = New Xml.XmlDocument
            Dim oICFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams
            Dim oCombo As SAPbouiCOM.ComboBox
            ParentFormUID = pformUid
            ' Form type "149" gives "23", and every other caller is treated as "17". Item "8" on
            ' the caller is read as the document number.
            ParentDocType = IIf(sboforms.Item(pformUid).TypeEx = "149", "23", "17")
            ParentDocNum = sboforms.Item(pformUid).Items.Item("8").Specific.String
            Dim oRs As SAPbobsCOM.Recordset
            oRs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Makes sure @IXVINOR_DT_ZU maps U_IXVINOR_DVT_DESC to itself. The new Code and Name
            ' are the largest numeric Code plus one: codes 1, 2 and 7 give "8", and a table with
            ' no numeric codes gives "1". The numeric filter uses HANA or SQL Server syntax
            ' depending on isB1HVersion.
            oRs.DoQuery("Select 1 from ""@IXVINOR_DT_ZU"" where ""U_ZU_Vte""='U_IXVINOR_DVT_DESC'")
            If oRs.EoF Then
                oRs.DoQuery("Insert into ""@IXVINOR_DT_ZU"" (""Code"",""Name"", ""U_ZU_Vte"", ""U_ZU_Ach"") select cast(coalesce(max(cast(""Code"" as integer)),0)+1 as varchar(10)), cast(coalesce(max(cast(""Code"" as integer)),0)+1 as varchar(10)),'U_IXVINOR_DVT_DESC', 'U_IXVINOR_DVT_DESC' from ""@IXVINOR_DT_ZU""  where " & IIf(isB1HVersion, "length(ltrim(""Code"",' +-.0123456789')) = 0", "ISNUMERIC (Code)=1"))
            End If
            ' Reads the header status from whichever of OQUT or ORDR holds this DocNum. The
            ' ObjType filter stops the other table from matching a document with the same number.
            oRs.DoQuery("Select ""DocStatus"", ""CANCELED"" from OQUT where ""DocNum""='" & Objets.StrClean(ParentDocNum, False) & "' and ""ObjType""='" & Objets.StrClean(ParentDocType, False) & "' union all Select  ""DocStatus"", ""CANCELED"" from ORDR where ""DocNum""='" & Objets.StrClean(ParentDocNum, False) & "' and ""ObjType""='" & Objets.StrClean(ParentDocType, False) & "' ")
            ' Either no matching header or a parent form outside OK mode ends the load here, so
            ' nothing is opened and the parent form stays open.
            If oRs.EoF OrElse sboforms.Item(pformUid).Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                sboapp.MessageBox("Impossible de charger l'assistant. Le document n'est pas enregistré.")
                Exit Sub
            End If
            ' The parent form is closed before the checks below, so it is already closed if
            ' PreCheckAssistantAchat stops the load.
            sboforms.Item(pformUid).Close()

            Dim PEnableCreation As Boolean = True
            ' Creation is disabled when the first field is "C" or the second is "O". This only
            ' controls the two generate buttons; the assistant still opens.
            If oRs.Fields.Item(0).Value.ToString = "C" OrElse oRs.Fields.Item(1).Value.ToString = "O" Then
                PEnableCreation = False
                sboapp.MessageBox("Le document est cloturé ou annulé. Il sera impossible de créer de nouveaux achats.")
            End If

            'c'est sale mais je vais boucler. Avec un tableau lignes à checker, pas très opti comme d'habitude mais en urgence on va 
            'dire que ça ira pour cette fois
            oRs.DoQuery("Select ""DocNum"" from POR1 T0 inner join OPOR T2 on T2.""DocEntry"" =T0.""DocEntry""  " & _
                " where coalesce(T0.""U_MG2S_IDLine"",'') <>''  and T2.""CANCELED""='N'  and T2.""DocStatus""='O'  and not exists" & _
                " (Select 1 from ""@MG2S_LINEID_HA"" T1 where T1.""U_DocEntry""=cast(T0.""DocEntry"" as varchar(20))" & _
                " and  T1.""U_ItemCode""=T0.""ItemCode"" and T1.""U_MG2S_LineID""=T0.""U_MG2S_IDLine"" and T1.""U_DocType""='22') ")
            ' The query returns the DocNum of each open, non-cancelled purchase order line whose
            ' U_MG2S_IDLine has no matching row in @MG2S_LINEID_HA for type 22. An order with
            ' several such lines is passed to CheckIdLines once per line.
            While Not oRs.EoF
                clsModuleAchat.CheckIdLines(oRs.Fields.Item(0).Value, 22)
                oRs.MoveNext()
            End While

            ' The parent's own lines go through the same check before PreCheckAssistantAchat reads
            ' them.
            clsModuleAchat.CheckIdLines(ParentDocNum, ParentDocType)
            ' This Exit Sub also skips the final Freeze(False), since no form has been loaded yet.
            If PreCheckAssistantAchat() = False Then Exit Sub
            ' The shared counter gives each instance a distinct UID, so several assistants can be
            ' open at once. For example, the first is IXVINOR_FAssAch0 and the next
            ' IXVINOR_FAssAch1.
            FormUID = "IXVINOR_FAssAch" + TypeCount.ToString
            TypeCount = TypeCount + 1
            oXMLDoc.Load(Objets.AppPath(True) & "ModuleAchat_frmAssistantAchat.srf")
            ' The uid attribute in the layout XML is overwritten before loading, so the form is
            ' created under FormUID.
            oXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOForm = SBOTools.LoadFormWithSettings(AppName, oXMLDoc, "")
            SBOForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok
            formResize()
            ' The form stays frozen while combos and grids are filled. The Freeze(False) after the
            ' Try releases it, even after a caught error.
            SBOForm.Freeze(True)
            '#############################################################################################################
            ' On déclare les combo
            '#############################################################################################################

            oCombo = SBOForm.Items.Item("cVteDocTyp").Specific
            oCombo.ValidValues.Add("23", "Devis")
            oCombo.ValidValues.Add("17", "Commande")
            SBOForm.DataSources.UserDataSources.Item("VteDocTyp").ValueEx = ParentDocType
            SBOForm.DataSources.UserDataSources.Item("VteDocNum").ValueEx = ParentDocNum
            SBOForm.DataSources.UserDataSources.Item("GenDefDoc").ValueEx = Objets.LocalGetSetting(AppName, "Config", "GenDefDoc", "N")
            SBOForm.DataSources.UserDataSources.Item("OpeGenDoc").ValueEx = Objets.LocalGetSetting(AppName, "Config", "OpeGenDoc", "Y")
            oCombo = SBOForm.Items.Item("cAchDocTyp").Specific
            ' For an order, the target types come from the U_RDR_AO and U_RDR_POR flags in
            ' @MG2S_DVTC_PARAMS_HA. With both set, the combo defaults to "22" and stays enabled;
            ' with one, that value is fixed. A quotation always targets "540000006" with the combo
            ' locked.
            If ParentDocType = "17" Then
                If SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_RDR_AO""='Y'") = "1" Then
                    oCombo.ValidValues.Add("540000006", "Appel d'offre")
                End If
                If SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_RDR_POR""='Y'") = "1" Then
                    oCombo.ValidValues.Add("22", "Commande d'achat")
                End If
                If oCombo.ValidValues.Count > 1 Then
                    SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "22"
                    AllowSelectTargetType = True
                Else
                    SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = oCombo.ValidValues.Item(0).Value.ToString
                    SBOForm.Items.Item("cAchDocTyp").Enabled = False
                End If
            Else
                oCombo.ValidValues.Add("540000006", "Appel d'offre")
                SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006"
                SBOForm.Items.Item("cAchDocTyp").Enabled = False
            End If
            ZeGridVtes = SBOForm.Items.Item("ZeLinesVte").Specific
            DtVte = New SBOTools.UI.DataTable(ZeGridVtes.DataTable)
            DtVte.SpecificColFormat.Add("Qte en Vente (U. stock)", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtVte.SpecificColFormat.Add("Qte en Achat (U. stock)", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtVte.SpecificColFormat.Add("Quantite à créer", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtVte.SpecificColFormat.Add("Article par unité", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtVte.SpecificColFormat.Add("Prix", SAPbouiCOM.BoFieldsType.ft_Price)
            ZeGridAchats = SBOForm.Items.Item("ZeGridAch").Specific
            DtAchat = New SBOTools.UI.DataTable(ZeGridAchats.DataTable)
            DtAchat.SpecificColFormat.Add("Qte en vente (U. stock)", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtAchat.SpecificColFormat.Add("Qte en achat (U. stock)", SAPbouiCOM.BoFieldsType.ft_Quantity)
            ZeGridDetailsAchats = SBOForm.Items.Item("ZeGridAchD").Specific
            DtDetatilAchat = New SBOTools.UI.DataTable(ZeGridDetailsAchats.DataTable)
            DtDetatilAchat.SpecificColFormat.Add("Qte", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtDetatilAchat.SpecificColFormat.Add("Article par Qte", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtDetatilAchat.SpecificColFormat.Add("Article par unité", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtDetatilAchat.SpecificColFormat.Add("Qte de stock", SAPbouiCOM.BoFieldsType.ft_Quantity)
            DtDetatilAchat.SpecificColFormat.Add("Prix", SAPbouiCOM.BoFieldsType.ft_Price)
            DtDetatilAchat.SpecificColFormat.Add("Montant (Doc)", SAPbouiCOM.BoFieldsType.ft_Sum)
            ' The generate buttons follow the status check above, but the form opens either way.
            SBOForm.Items.Item("bGenereSel").Enabled = PEnableCreation
            SBOForm.Items.Item("bGenereAll").Enabled = PEnableCreation
            ' Both business-partner choose-from-lists are limited to CardType "S", so only
            ' suppliers can be picked.
            Dim oConds As SAPbouiCOM.Conditions = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            Dim oCon As SAPbouiCOM.Condition = oConds.Add()
            oCon.Alias = "CardType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = "S"
            SBOForm.ChooseFromLists.Item("CFL_OCRD").SetConditions(oConds)
            SBOForm.ChooseFromLists.Item("CFL_OCRD1").SetConditions(oConds)

            ' Adds a single-selection choose-from-list for object type "10000199" at run time,
            ' under UID CFL_UOM.
            oICFLCreationParams = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)
            oICFLCreationParams.ObjectType = "10000199"
            oICFLCreationParams.MultiSelection = False
            oICFLCreationParams.UniqueID = "CFL_UOM"
            SBOForm.ChooseFromLists.Add(oICFLCreationParams)

            ' The grids are filled only after every combo, data table wrapper and choose-from-list
            ' has been set up.
            LoadArticle(Nothing)
            loadselect(False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("Erreur au chargement de l'assistant d'achat : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        ' Runs after both success and caught errors, but not after the Exit Sub paths, which leave
        ' before any form exists.
        If Not SBOForm Is Nothing Then SBOForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Returns False only when importing a missing item fails. It returns True otherwise, including
    ''' after any other exception, which is only reported in the status bar.
    ''' </summary>
    Private Function PreCheckAssistantAchat() As Boolean
        'Cette fonction permet de corriger des données qui peuvent créer des comportements non désirés dans l'assistant
        'Par exemple si une ligne a un fournisseur qui n'est pas un fournisseur, il n'apparaitra pas dans la liste des achats
        'Pour le corriger, on demande en option de remplacer le fournisseur non compatible par l'article par celui renseigné dans la fiche article
        Try
            Dim oRs As SAPbobsCOM.Recordset
            Dim oRs2 As SAPbobsCOM.Recordset
            oRs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' This finds purchasable item lines whose U_MG2S_Four1 is empty or not a supplier,
            ' along with the item's own CardCode from OITM. The ObjType filter means only the
            ' table matching ParentDocType returns rows.
            oRs.DoQuery("SELECT T1.""ObjType"", T1.""DocEntry"", T1.""LineNum"", T2.""CardCode"" FROM OQUT T0 INNER JOIN QUT1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" AND T2.""PrchseItem"" = 'Y' LEFT OUTER JOIN OCRD ON T1.""U_MG2S_Four1"" = OCRD.""CardCode"" AND OCRD.""CardType"" = 'S' WHERE OCRD.""CardCode"" IS NULL and T0.""DocNum""='" & Objets.StrClean(ParentDocNum, False) & "' and T0.""ObjType""='" & ParentDocType & _
             "' union SELECT T1.""ObjType"", T1.""DocEntry"", T1.""LineNum"", T2.""CardCode"" FROM ORDR T0 INNER JOIN RDR1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" AND T2.""PrchseItem"" = 'Y' LEFT OUTER JOIN OCRD ON T1.""U_MG2S_Four1"" = OCRD.""CardCode"" AND OCRD.""CardType"" = 'S' WHERE OCRD.""CardCode"" IS NULL and T0.""DocNum""='" & Objets.StrClean(ParentDocNum, False) & "' and T0.""ObjType""='" & ParentDocType & "'")
            ' On "Oui" (button 1), each row updates both QUT1 and RDR1. The DocEntry, LineNum and
            ' ObjType filter means only the line in the parent's own table changes. On "Non", the
            ' lines are left as they are.
            If Not oRs.EoF Then
                If sboapp.MessageBox("Certains fournisseurs ne sont pas définis. Souhaitez vous renseigner à la place le fournisseur définis dans la fiche article?", 1, "Oui", "Non") = 1 Then
                    While Not oRs.EoF
                        oRs2.DoQuery("Update QUT1 set ""U_MG2S_Four1""='" & Objets.StrClean(oRs.Fields.Item("CardCode").Value.ToString, False) & "' where ""DocEntry""=" & oRs.Fields.Item("DocEntry").Value.ToString & " and ""LineNum""=" & oRs.Fields.Item("LineNum").Value.ToString & _
                                     " and ""ObjType""=" & oRs.Fields.Item("ObjType").Value.ToString)
                        oRs2.DoQuery("Update RDR1 set ""U_MG2S_Four1""='" & Objets.StrClean(oRs.Fields.Item("CardCode").Value.ToString, False) & "' where ""DocEntry""=" & oRs.Fields.Item("DocEntry").Value.ToString & " and ""LineNum""=" & oRs.Fields.Item("LineNum").Value.ToString & _
                                     " and ""ObjType""=" & oRs.Fields.Item("ObjType").Value.ToString)
                        oRs.MoveNext()
                    End While
                End If
            End If
            ' Only orders are compared. A LINK_ACH row whose BaseSalQty is set and differs from
            ' SalQty triggers a warning, and loading continues.
            If ParentDocType = "17" Then
                oRs.DoQuery("select 1 from ""MG2S_DVTC_vwAchatLiesCommande"" (" & ParentDocEntry & ") where coalesce(""BaseSalQty"", ""SalQty"")<>""SalQty"" and ""ObjType""='LINK_ACH'")
                If Not oRs.EoF Then
                    sboapp.MessageBox("Attention, les quantités validées en commandes diffèrent de celles du devis d'origine. " & vbCrLf & "Merci d'ajuster les quantités d'articles liés aux lignes de ventes en écarts.")
                End If
            End If
            ' on vérifie si des articles liés n'existent pas dans la bdd
            If ParentDocType = "17" Then
                ' Codes are compared case-insensitively, and a code matching an item's
                ' U_SYMETIX_DVT_ItemCode counts as existing.
                oRs.DoQuery("select ""ItemCode"" from ""MG2S_DVTC_vwAchatLiesCommande"" (" & ParentDocEntry & _
                            ")  where UPPER(""ItemCode"") not in " & _
                            "(Select UPPER(""ItemCode"") from OITM UNION ALL Select UPPER(""U_SYMETIX_DVT_ItemCode"") from OITM) ")
            Else
                ' Runs the same query as the order branch, so quotations and orders are checked
                ' alike.
                oRs.DoQuery("select ""ItemCode"" from ""MG2S_DVTC_vwAchatLiesCommande"" (" & ParentDocEntry & _
                            ")  where UPPER(""ItemCode"") not in " & _
                                                        "(Select UPPER(""ItemCode"") from OITM UNION ALL Select UPPER(""U_SYMETIX_DVT_ItemCode"") from OITM) ")
            End If
            ' Each missing code is imported from the reference base in turn. The first non-zero
            ' result closes the waiter, shows LastImportErrors and returns False; codes imported
            ' before it stay in place.
            If Not oRs.EoF Then
                Dim Waiter As New IXVINOR_Waiter.clsWaiter
                Try
                    Waiter.Show("Création des articles depuis la base de référence", "CC")
                    While Not oRs.EoF
                        If SharedTools_ImportArticle.ImportFromBaseRef(oRs.Fields.Item(0).Value.ToString, Nothing, "") <> 0 Then
                            Waiter.Close()
                            sboapp.MessageBox("Erreur lors de la création de l'article " & oRs.Fields.Item(0).Value.ToString & " : " & SharedTools_ImportArticle.LastImportErrors)
                            Return False
                        End If
                        oRs.MoveNext()
                    End While
                    Waiter.Close()
                Catch ex As Exception
                    ' If building the message with the current code fails, a generic message
                    ' without the code is shown instead.
                    Try
                        sboapp.MessageBox("Erreur lors de la création de l'article " & oRs.Fields.Item(0).Value.ToString & " : " & ex.Message)
                    Catch
                        sboapp.MessageBox("Erreur lors de la création des article : " & ex.Message)
                    End Try
                    If Not Waiter Is Nothing Then Waiter.Close()
                    Return False
                End Try
            End If
            ' This rewrites U_ItemCode on every row of @MG2S_DVTC_LACHL, not only on this
            ' document's rows, so that it holds the exact OITM code. A row matched
            ' case-insensitively or through U_SYMETIX_DVT_ItemCode gets that item's code, so "abc12"
            ' becomes "ABC12".
            oRs.DoQuery("UPDATE T1 SET T1.""U_ItemCode"" = T2.""ItemCode"" FROM ""@MG2S_DVTC_LACHL"" T1 INNER JOIN OITM T2 ON UPPER(T2.""ItemCode"")=UPPER(T1.""U_ItemCode"") OR T2.""U_SYMETIX_DVT_ItemCode""=T1.""U_ItemCode"" where UPPER(T1.""U_ItemCode"") <> UPPER(T2.""ItemCode"")")


        Catch ex As Exception
            ' Any failure outside the import step ends up here. It is only reported, and the
            ' function still returns True, so loading continues.
            SBOTools.SetStatusBarMessage("Assistant d'achat : PreCheckAssistantAchat : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        Return True
    End Function

End Class
