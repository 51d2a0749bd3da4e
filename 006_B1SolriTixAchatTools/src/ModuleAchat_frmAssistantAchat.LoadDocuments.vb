#Region "Imports"

Imports System.Collections.Generic
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass


#End Region

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms


#Region "Declaration & init"

#End Region

#Region "Populate"

    ''' <summary>
    ''' Reads the checked rows of ZeGridVtes into ColDocuments, checks them, then fills DtAchat with
    ''' one row per proposed purchase document for ZeGridAchats. It returns True only when that grid
    ''' is built. A refused prompt, a failed check, no checked row or an exception each give False.
    ''' The loadselect pane 2 branch later rebuilds its detail query from the ColDocuments filled
    ''' here.
    ''' </summary>
    Private Function LoadDocuments() As Boolean
        Dim ocorectset As SAPbobsCOM.Recordset = Nothing
        Try
            Dim stIsTTC As String = ""
            ' isTTC is True when the chosen purchase document type is 540000006, and in that case
            ' the missing-price prompt below is never shown.
            Dim isTTC As Boolean = CBool(SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006")

            Dim dt As SAPbouiCOM.DataTable = ZeGridVtes.DataTable
            ' ColDocuments is rebuilt from scratch on every call. A False return inside the loop
            ' leaves it holding only the rows read before that point.
            ColDocuments.Clear()
            For z As Integer = 0 To dt.Rows.Count - 1
                If dt.GetValue("Créer", z) = "Y" Then
                    Dim Ligne As New DocumentLine
                    Dim s As String
                    ' s is the grouping key: name and supplier, then the AddTo, Group and
                    ' DirectLiv parts when present. For example, Nom "ACME", Fournisseur "F01",
                    ' group "G1" and drop ship "N" give "ACME//F01Group:G1DirectLiv:N", and all
                    ' rows with that key share one collection.
                    s = dt.GetValue("Nom", z) + "//" + dt.GetValue("Fournisseur", z)
                    Ligne.Nom = dt.GetValue("Nom", z)
                    Ligne.LineNum = dt.GetValue("LineNum", z)
                    Ligne.VisOrder = dt.GetValue("VisOrder", z)
                    Ligne.Type = dt.GetValue("ObjType", z)
                    Ligne.Fournisseur = dt.GetValue("Fournisseur", z)
                    ' A zero "Ajouter à" adds nothing to the key, so such rows are grouped only by
                    ' the other parts.
                    If ZeGridVtes.DataTable.GetValue("Ajouter à", z) <> 0 Then
                        s += "AddTo:" + dt.GetValue("Ajouter à", z).ToString
                        Ligne.AddTo = dt.GetValue("Ajouter à", z).ToString
                    End If
                    If ZeGridVtes.DataTable.GetValue("Groupe", z) <> "" Then
                        s += "Group:" + dt.GetValue("Groupe", z).ToString
                        Ligne.Groupe = dt.GetValue("Groupe", z).ToString
                    End If
                    ' Both dates are required on every checked row, and one missing date stops the
                    ' whole load.
                    If dt.GetValue("Livraison", z) Is Nothing OrElse dt.GetValue("Validation", z) Is Nothing Then
                        sboapp.MessageBox("Certains articles n'ont pas de date de validation / livraison. Validation impossible")
                        Return False
                    End If
                    s += "DirectLiv:" + dt.GetValue("Livraison Directe", z).ToString

                    Ligne.DirecteLiv = dt.GetValue("Livraison Directe", z).ToString
                    Ligne.WhsCode = dt.GetValue("Magasin", z).ToString
                    Ligne.ShipCardCode = dt.GetValue("Partenaire Livraison", z).ToString
                    Ligne.ShipToCode = dt.GetValue("Adresse Livraison", z).ToString
                    Ligne.ValDate = dt.GetValue("Validation", z)

                    Ligne.ItemCode = dt.GetValue("Article", z)
                    Ligne.ItemName = dt.GetValue("Désignation", z)
                    Ligne.Prix = dt.GetValue("Prix", z)
                    Ligne.Devise = dt.GetValue("Devise", z)
                    Ligne.DateLiv = dt.GetValue("Livraison", z)
                    ' An UgpEntry of -1 means no unit-of-measure group, the same test loadselect
                    ' uses for its UOM join. Any other value needs a Code UM.
                    If dt.GetValue("UgpEntry", z) <> -1 Then
                        If dt.GetValue("Code UM", z) = "" Then
                            sboapp.SetStatusBarMessage("Vous devez renseigner des codes UM manquants", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Return False
                        End If
                    End If
                    Ligne.UQ = dt.GetValue("Code UM", z)
                    Ligne.Qte = dt.GetValue("Quantite à créer", z)
                    Ligne.unit = dt.GetValue("Unité de création", z)
                    Ligne.UnitQte = dt.GetValue("Article par unité", z)
                    Dim col As New Collection
                    ' The existing collection for the key is taken out and added back with the new
                    ' line, so each key maps to a single collection that holds all its lines in
                    ' grid order.
                    If ColDocuments.ContainsKey(s) Then
                        col = ColDocuments(s)
                        ColDocuments.Remove(s)
                    End If
                    col.Add(Ligne)
                    ' stIsTTC gathers every checked line's SQL row, joined by "union all", and
                    ' every query below reads it as the derived table V.
                    If stIsTTC <> "" Then stIsTTC += " union all "
                    stIsTTC += Ligne.ToReqSqlString()
                    ColDocuments.Add(s, col)

                    ' After one confirmed "Oui", isTTC is set to True, so the question is asked at
                    ' most once per call.
                    If Ligne.Prix = 0 AndAlso Not isTTC Then
                        If sboapp.MessageBox("Attention, certains articles n'ont pas de tarifs. Continuer?",, "Oui", "Non") = 2 Then Return False
                        isTTC = True
                    End If
                End If
            Next
            dt = Nothing

            ' An empty stIsTTC means no row had Créer = "Y".
            If stIsTTC = "" Then
                sboapp.SetStatusBarMessage("Aucune ligne sélectionnée pour la création", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Return False
            End If

            ocorectset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Lists suppliers frozen in OCRD that still have a positive total quantity. The codes
            ' are shown quoted and separated, for example 'F01' ,'F02', and answering "Non" (2)
            ' cancels the load.
            Dim strsql As String = "Select ""Fournisseur""  " & _
                                   " from (" & stIsTTC & ") V inner join OCRD on OCRD.""CardCode""=v.""Fournisseur""" & _
                                   " and OCRD.""frozenFor""='Y' group by ""Fournisseur"" having sum( V.""Qte"")>0 "
            ocorectset.DoQuery(strsql)
            If Not ocorectset.EoF Then
                Dim stPart As String = ""
                While Not ocorectset.EoF
                    stPart += "'" & ocorectset.Fields.Item(0).Value.ToString & "'"
                    ocorectset.MoveNext()
                    If Not ocorectset.EoF Then stPart += " ,"
                End While
                If sboapp.MessageBox("Certains fournisseurs sélectionné sont inactif (" & stPart & "). Continuer?", 2, "Oui", "Non") = 2 Then Return False
            End If

            'check sur les adrs
            strsql = "Select ""ShipCardCode"", ""ShipToCode""  " & _
                                   " from (" & stIsTTC & ") V " & _
                                   " LEFT JOIN CRD1 T2 ON V.""ShipCardCode"" = T2.""CardCode""" & _
                                   " and V.""ShipToCode"" = T2.""Address""" & _
                                   " and T2.""AdresType"" = 'S'" & _
                                   " where T2.""CardCode"" is null" & _
                                   " and V.""DirecteLiv"" = 'N'" & _
                                   " and coalesce(V.""ShipCardCode"",'') <>''" & _
                                   " group by  ""ShipCardCode"", ""ShipToCode"" having sum( V.""Qte"")>0 "
            ' Keeps only non-drop-ship lines whose ship partner is set but has no ship-to (type
            ' 'S') CRD1 row with that address name. Each partner and address pair is listed on its
            ' own line. If the user goes on, these lines still reach Req, where the LEFT JOIN
            ' shows them as "Standard".
            ocorectset.DoQuery(strsql)
            If Not ocorectset.EoF Then
                Dim stPart As String = ""
                While Not ocorectset.EoF
                    stPart += "Adresse : " & ocorectset.Fields.Item(1).Value.ToString & " ( Partenaire : " & ocorectset.Fields.Item(0).Value.ToString & ")"
                    ocorectset.MoveNext()
                    If Not ocorectset.EoF Then stPart += vbNewLine
                End While
                If sboapp.MessageBox("Les adresses suivantes ne sont pas valides. " & vbNewLine & stPart & vbNewLine & "Elles seront ignorées lors de la validation. Continuer?", 2, "Oui", "Non") = 2 Then Return False
            End If


            ' The defaults "S" and "U" apply when the parameter table has no row. Otherwise its
            ' first row decides where the buyer (U_SRC_SLP) and the owner (U_SRC_OWN) come from.
            Dim slpParam As String = "S"
            Dim slpOwnP As String = "U"
            ocorectset.DoQuery("Select ""U_SRC_SLP"", ""U_SRC_OWN"" from ""@MG2S_DVTC_PARAMS_HA""")
            If Not ocorectset.EoF Then
                slpParam = ocorectset.Fields.Item(0).Value.ToString()
                slpOwnP = ocorectset.Fields.Item(1).Value.ToString()
            End If

            Dim slpCode As Integer = -1
            ' Each UNION branch is switched on by comparing the parameter with a literal. 'S'
            ' reads SlpCode from the parent quotation or order matched by object type and DocNum,
            ' and 'U' reads the current user's salesPrson in OHEM. Any other parameter value
            ' returns no row.
            ocorectset.DoQuery("SELECT ""SlpCode"" from ""OQUT"" " & _
                    "where ""ObjType"" = '" & Replace(ParentDocType, "'", "''") & "' and ""DocNum""='" & Replace(ParentDocNum, "'", "''") & "' and '" & slpParam & "'='S' " & vbNewLine & _
                    "UNION SELECT ""SlpCode"" from ""ORDR"" " & _
                    "where ""ObjType"" = '" & Replace(ParentDocType, "'", "''") & "' and ""DocNum""='" & Replace(ParentDocNum, "'", "''") & "' and '" & slpParam & "'='S' " & vbNewLine & _
                    "UNION Select coalesce(""salesPrson"", -1) from OHEM where ""userId"" = '" & sbocomp.UserSignature.ToString & "' and '" & slpParam & "'='U' ")

            ' Only the first row is used. With no row, slpCode stays -1 and Req falls back to each
            ' supplier's own SlpCode.
            If Not ocorectset.EoF Then slpCode = ocorectset.Fields.Item(0).Value

            Dim ownerCode As Integer = -1
            ' Same switch for the owner: the OwnerCode of the parent document for 'S', or the
            ' current user's empID for 'U'. With no row, ownerCode stays -1 and Gestionnaire is
            ' null.
            ocorectset.DoQuery("SELECT ""OwnerCode"" from OQUT where ""ObjType"" = '" & Replace(ParentDocType, "'", "''") & "' and ""DocNum""='" & Replace(ParentDocNum, "'", "''") & "'  and '" & slpOwnP & "'='S'" & vbNewLine & _
                    "UNION SELECT ""OwnerCode"" from ORDR where ""ObjType"" = '" & Replace(ParentDocType, "'", "''") & "' and ""DocNum""='" & Replace(ParentDocNum, "'", "''") & "'  and '" & slpOwnP & "'='S' " & vbNewLine & _
                    "UNION Select ""empID"" from OHEM where ""userId"" = '" & sbocomp.UserSignature.ToString & "'  and '" & slpOwnP & "'='U' ")

            If Not ocorectset.EoF Then ownerCode = ocorectset.Fields.Item(0).Value


            ' Builds one row per proposed purchase document. Lines that share supplier, name,
            ' ship-to, drop-ship flag, validation date, group, document, currency and supplier
            ' SlpCode are merged, with the latest line date as Date Livraison. A missing ship-to
            ' shows as 'Standard', and loadselect pane 2 matches detail lines on these same
            ' values. Statut, Doc Achat and Type start null.
            Dim Req As String = "Select V.""Fournisseur"", V.""Nom"", 'Y' as ""Créer""" + _
                    ", cast(" + IIf(slpCode <> -1, slpCode.ToString, "OCRD.""SlpCode""") + " as varchar(10)) as ""Acheteur""" + _
                    ", cast(" + IIf(ownerCode <> -1, ownerCode.ToString, "null") + " as varchar(10)) as ""Gestionnaire""" + _
                    ", V.""Groupe"", V.""Document"" , " + _
                    " V.""DirecteLiv"" ," + _
                    " T2.""CardCode"" as ""Livré à""," + _
                    " COALESCE(T2.""Address"",'Standard') ""Adresse""," + _
                    " V.""Validation"", Max(V.""Livraison"") ""Date Livraison"", " + _
                    " case when OCRD.""Currency""='##' then 'EUR' else  OCRD.""Currency"" end as ""Devise"" " + _
                    ", cast (null as varchar(254)) as ""Statut"" " + _
                    ", cast (null as varchar(254)) as ""Doc Achat""" + _
                    ", cast (null as integer) ""Type""" + _
                    " from (" + stIsTTC + _
                    (") V inner join OCRD on OCRD.""CardCode""=v.""Fournisseur""" & _
                    " LEFT JOIN CRD1 T2 ON V.""ShipCardCode"" = T2.""CardCode""" & _
                    " and V.""ShipToCode"" = T2.""Address""" & _
                    " and T2.""AdresType"" = 'S'" & _
                    " group by V.""Fournisseur"", V.""Nom"", " & _
                    " T2.""CardCode"", COALESCE(T2.""Address"",'Standard') ," & _
                    " V.""DirecteLiv"" , V.""Validation"", V.""Groupe"", V.""Document"" ," & _
                    "case when OCRD.""Currency""='##' then 'EUR' else  OCRD.""Currency"" end " & _
                    ",OCRD.""SlpCode"" having sum( V.""Qte"")>0 ")

            DtAchat.ExecuteQuery(Req, Nothing)

            CType(ZeGridAchats.Columns.Item("Créer"), SAPbouiCOM.GridColumn).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            CType(ZeGridAchats.Columns.Item("Acheteur"), SAPbouiCOM.GridColumn).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            CType(ZeGridAchats.Columns.Item("Gestionnaire"), SAPbouiCOM.GridColumn).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            ' Every column but Devise is locked here. Créer, Acheteur and Gestionnaire are
            ' unlocked again at the end, after their combos are filled.
            For Each column As SAPbouiCOM.GridColumn In ZeGridAchats.Columns
                If column.UniqueID <> "Devise" Then
                    column.Editable = False
                End If
            Next
            CType(ZeGridAchats.Columns.Item("Devise"), SAPbouiCOM.GridColumn).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            SBOTools.UI.Grid.LoadValidValuesByInLine(ZeGridAchats.Columns.Item("Devise"), "select ""CurrCode"" , ""CurrName""  from OCRN ", False)
            Dim idxDevise As Integer = 0
            ' idxDevise is 1-based because CommonSetting.SetCellEditable counts rows and columns
            ' from 1, which is also why the row passed is index + 1.
            For c As Integer = 0 To ZeGridAchats.Columns.Count - 1
                If ZeGridAchats.Columns.Item(c).UniqueID = "Devise" Then idxDevise = c + 1
            Next
            For index As Integer = 0 To ZeGridAchats.Rows.Count - 1
                ' Devise can be edited only on rows whose supplier's currency is '##' (all
                ' currencies), and one query runs per row.
                ZeGridAchats.CommonSetting.SetCellEditable(index + 1, idxDevise, SBOTools.GetSelect("Select 1 from OCRD where ""CardCode"" ='" & MG2S_ClassLib.Objets.StrClean(ZeGridAchats.DataTable.GetValue("Fournisseur", index), False) & "' and ""Currency""='##'") = "1")
            Next
            CType(ZeGridAchats.Columns.Item("Fournisseur"), EditTextColumn).LinkedObjectType = CInt(BoLinkedObject.lf_BusinessPartner)
            CType(ZeGridAchats.Columns.Item("Livré à"), EditTextColumn).LinkedObjectType = CInt(BoLinkedObject.lf_BusinessPartner)
            ocorectset.DoQuery("Select ""SlpCode"", ""SlpName"" from OSLP")
            Dim LigneCombo As SAPbouiCOM.ComboBoxColumn

            ' Acheteur offers every OSLP code, with its name as the shown description.
            LigneCombo = ZeGridAchats.Columns.Item("Acheteur")
            LigneCombo.DisplayType = BoComboDisplayType.cdt_Description
            LigneCombo.ExpandType = BoExpandType.et_ValueDescription
            While Not ocorectset.EoF
                LigneCombo.ValidValues.Add(ocorectset.Fields.Item(0).Value.ToString(), ocorectset.Fields.Item(1).Value.ToString())
                ocorectset.MoveNext()
            End While
            ' Gestionnaire shows "LASTNAME firstName" for each employee. isB1HVersion picks the
            ' HANA concatenation operator || instead of +.
            ocorectset.DoQuery("Select ""empID"", UPPER(""lastName"")" + IIf(isB1HVersion, "||", "+") + "' '" + IIf(isB1HVersion, "||", "+") + """firstName"" from OHEM")
            LigneCombo = ZeGridAchats.Columns.Item("Gestionnaire")
            LigneCombo.DisplayType = BoComboDisplayType.cdt_Description
            LigneCombo.ExpandType = BoExpandType.et_ValueDescription
            While Not ocorectset.EoF
                LigneCombo.ValidValues.Add(ocorectset.Fields.Item(0).Value.ToString(), ocorectset.Fields.Item(1).Value.ToString())
                ocorectset.MoveNext()
            End While

            CType(ZeGridAchats.Columns.Item("Créer"), SAPbouiCOM.GridColumn).Editable = True
            CType(ZeGridAchats.Columns.Item("Acheteur"), SAPbouiCOM.GridColumn).Editable = True
            CType(ZeGridAchats.Columns.Item("Gestionnaire"), SAPbouiCOM.GridColumn).Editable = True
            ' Statut, Doc Achat and Type are kept as hidden columns. Req fills all three with
            ' null.
            CType(ZeGridAchats.Columns.Item("Statut"), SAPbouiCOM.GridColumn).Visible = False
            CType(ZeGridAchats.Columns.Item("Doc Achat"), SAPbouiCOM.GridColumn).Visible = False
            CType(ZeGridAchats.Columns.Item("Doc Achat"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "112"
            CType(ZeGridAchats.Columns.Item("Type"), SAPbouiCOM.GridColumn).Visible = False
            Return True
        Catch ex As Exception
            ' After the message, control leaves the Try without a Return, so the function gives
            ' its default value False.
            SBOTools.SetStatusBarMessage("Assistant d'achat : LoadDocuments : " & ex.Message, BoMessageTime.bmt_Long, True)
        Finally
            ' The recordset is a COM object. It is released in Finally so it is freed on every
            ' exit, including the early Return False paths.
            If ocorectset IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(ocorectset) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ocorectset)
        End Try
    End Function
#End Region

End Class
