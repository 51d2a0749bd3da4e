' Loads the data behind the purchase assistant's three panes from SAP Business One, choosing the
' query by the form's pane level. Pane 1 lists the open, purchasable lines of the parent quotation
' or sales order, one row per supplier slot. Each row carries stock-unit quantities already
' ordered and a target date, and pane 1 also sets up the grid columns. Pane 2 shows the detail
' lines of the one purchase group selected in ZeGridAchats, built from the DocumentLine objects
' held in ColDocuments, and pane 3 lists the purchase documents already linked to the selected
' sales line. Pane 1 relies on ListOfLine, which a renewal rebuilds from the rows marked in
' ZeGridAchats, and on ParentDocType, ParentDocEntry and ParentDocNum being set beforehand.
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

#Region "Private Functions"
    ''' <summary>
    ''' Returns False when pane 1 finds no row or when anything throws, and True otherwise,
    ''' including pane levels other than 1 to 3, which do nothing. With RenewSelection the list of
    ''' selected sales lines is rebuilt from ZeGridAchats first and, after loading, every row of the
    ''' sales grid is selected and passed on.
    ''' </summary>
    Private Function loadselect(Optional ByVal RenewSelection As Boolean = False) As Boolean
        ' Starts as Nothing so the Finally block can tell whether a COM recordset was obtained and
        ' must be released.
        Dim rst As SAPbobsCOM.Recordset = Nothing
        Try
            ' One recordset serves both the emptiness check of pane 1 and the currency list read
            ' while the columns are set up.
            rst = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim StrSQL As String = ""
            Dim idxGroup As Integer
            ' PaneLevel decides which query runs: 1 for the sales lines, 2 for the purchase lines
            ' of one group, 3 for the purchases already linked to one sales line.
            Select Case SBOForm.PaneLevel
                Case 1 'Vente
                    '20130607 - [IXVINOR_ASATC_PLf01]-
                    'Sélection des livraisons en cours
                    If ParentDocType = "23" Then 'Devis
                        '20130906 - [IXVINOR_ASATC_PLf06]+
                        For idxGroup = 1 To 4
                            ' For supplier slot idxGroup, the inner query reads
                            ' U_MG2S_Four, FourName, ShipCardCode and ShipToCode with that
                            ' slot number, so one sales line can give up to four rows.
                            ' Quantities are in stock units. With UseBaseUn 'N', 3 sold units
                            ' of NumPerMsr 12 give 36, and NumInBuy 6 then gives 6 purchase
                            ' units to create. Prix HA 24 per unit of 12 gives 2 per stock
                            ' unit, and times NumInBuy 6 gives 12 per purchase unit. A
                            ' currency of '##' is replaced by EUR. The line name wins over the
                            ' card name only when the supplier has HAFromDoc 'Y' and the slot
                            ' name is not empty. A drop-ship warehouse delivers to the
                            ' customer and its ship-to, and any other warehouse delivers to
                            ' the slot's ship partner and address.
                            StrSQL += "SELECT T0.""Nom"" ,T0.""Fournisseur"", Case When T0.""DropShip""='Y' then T0.""Client"" else T0.""LivrCardCode"" end ""Partenaire Livraison"", " & _
                                "Case When T0.""DropShip""='Y' then T0.""ShipToCode"" else T0.""LivrToCode"" end ""Adresse Livraison"",  " & vbNewLine & _
                                "T0.""DocEntry"",T0.""ObjType"" , T0.""U_MG2S_IDLine"" as ""LineNum"",  T0.""ItemCode"" as ""Article"", T0.""Dscription"" as ""Désignation"",   " & vbNewLine & _
                                "T0.""WhsCode"" ""Magasin""," & vbNewLine & _
                                "(T0.""Quantity""* case when coalesce(T0.""UseBaseUn"",'Y') ='N' then T0.""NumPerMsr"" else 1 end)  as ""Qte en Vente (U. stock)"",   " & vbNewLine & _
                                "Sum(coalesce(Achat.""Quantity"",0) * case when coalesce(Achat.""UseBaseUn"",'Y') ='N' then Achat.""NumPerMsr"" else 1 end) as ""Qte en Achat (U. stock)"",   " & vbNewLine & _
                                "(T0.""Quantity""* case when coalesce(T0.""UseBaseUn"",'Y') ='N' then T0.""NumPerMsr"" else 1 end) /T0.""NumInBuy"" as ""Quantite à créer"", " & vbNewLine & _
                                "T0.""UgpEntry"", UOM.""UomCode"" as ""Code UM"",  " & vbNewLine & _
                                "T0.""BuyUnitMsr"" as ""Unité de création"", T0.""NumInBuy"" as ""Article par unité"", T0.""NumInBuy"" as ""SvgNumPerMsr"", " & vbNewLine & _
                                "T0.""Livraison"" as ""Date Livraison (Vente)"",   " & vbNewLine & _
                                "T0.""DropShip"" as ""Livraison Directe"", 'Y' as ""Créer"",  " & vbNewLine & _
                                "cast(null as integer) as ""Ajouter à"", cast(null as varchar(20)) as ""Groupe"", T0.""LeadTime"" as ""Délai appro."",  " & vbNewLine & _
                                "current_timestamp as ""Validation"",	" & vbNewLine & _
                                IIf(clsModules.isB1HVersion, "ADD_DAYS(T0.""Livraison"", - coalesce(T0.""LeadTime"",0)) ""Livraison"",", "DateAdd(d,- coalesce(T0.LeadTime,0),T0.Livraison) Livraison, ") & vbNewLine & _
                                "T0.""Prix""*T0.""NumInBuy"" ""Prix"" ,  " & vbNewLine & _
                                "T0.""Devise"" , T0.""VisOrder"" " & vbNewLine & _
                                "FROM  (" & vbNewLine & _
                                "	select T1.""ObjType"", OCRD.""CardCode"" as ""Fournisseur"",  " & _
                                "case when OCRD.""U_IXVINOR_HAFromDoc""='Y' and coalesce(T1.""U_MG2S_FourName" & idxGroup.ToString & """ ,'')<>'' then T1.""U_MG2S_FourName" & idxGroup.ToString & """ else OCRD.""CardName"" end as ""Nom"", " & _
                                "T0.""CardCode"" as ""Client"", T0.""ShipToCode"",T0.""DocNum"",T0.""DocEntry"", T1.""U_MG2S_IDLine"",T1.""ItemCode"",T2.""LeadTime"", " & _
                                "T1.""WhsCode"", T1.""Dscription"",T1.""LineStatus"", T10.""DropShip"" , " & _
                                "  T1.""UseBaseUn"", T1.""unitMsr"", T1.""NumPerMsr"",T2.""BuyUnitMsr"", T2.""NumInBuy"",  " & vbNewLine & _
                                "	case when coalesce(OCRN.""CurrCode"",OCRD.""Currency"")='##' then 'EUR' else coalesce(OCRN.""CurrCode"",OCRD.""Currency"") end as ""Devise"" ,  " & vbNewLine & _
                                "	Sum(T1.""Quantity"") ""Quantity"", Min(coalesce(T1.""ShipDate"",current_timestamp)) as ""Livraison"", Min(T1.""U_MG2S_PrixHA""/case when coalesce(""UseBaseUn"",'Y') ='N' then ""NumPerMsr"" else 1 end) as ""Prix"" , " & vbNewLine & _
                                " T1.""U_MG2S_ShipCardCode" & idxGroup.ToString & """ as ""LivrCardCode"" , T1.""U_MG2S_ShipToCode" & idxGroup.ToString & """ as ""LivrToCode"" " & vbNewLine & _
                                "    ,T2.""UgpEntry"", T2.""PUoMEntry"", Min(T1.""DocVisOrder"") ""VisOrder"" " & vbNewLine & _
                                "	from OQUT T0   " & vbNewLine & _
                                "	INNER JOIN ""MG2S_DVTC_vwAchatLiesDevis""(" & ParentDocEntry & ") T1  on T1.""DocEntry""=T0.""DocEntry""" & vbCrLf & _
                                "	INNER JOIN OWHS T10 ON T1.""WhsCode"" = T10.""WhsCode""  " & vbNewLine & _
                                "	INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" and T2.""PrchseItem"" ='Y'  " & vbNewLine & _
                                "	Left Join OCRN on T1.""U_MG2S_DeviseHA""=OCRN.""CurrCode""  " & vbNewLine & _
                                "	Left Join OCRD on T1.""U_MG2S_Four" & idxGroup.ToString & """=OCRD.""CardCode"" and OCRD.""CardType""='S'  " & vbNewLine & _
                                "	where  T0.""DocNum""='" & ParentDocNum & "' and T1.""LineStatus""='O' and T0.""CANCELED""='N'  " & vbNewLine & _
                                "	group by T1.""ObjType"",  OCRD.""CardCode"",case when OCRD.""U_IXVINOR_HAFromDoc""='Y'  and coalesce(T1.""U_MG2S_FourName" & idxGroup.ToString & """,'')<>'' then T1.""U_MG2S_FourName" & idxGroup.ToString & """  else OCRD.""CardName"" end ," & _
                                "T0.""CardCode"" , T0.""ShipToCode"", T0.""DocNum"",T0.""DocEntry"",T1.""U_MG2S_IDLine"",T1.""ItemCode"",T2.""LeadTime"", T1.""WhsCode"", T1.""Dscription"", T1.""LineStatus"" ,T10.""DropShip"" , " & _
                                "T1.""UseBaseUn""," & _
                                " T1.""unitMsr"", T1.""NumPerMsr"",T2.""BuyUnitMsr"", T2.""NumInBuy"", " & vbNewLine & _
                                "	case when coalesce(OCRN.""CurrCode"",OCRD.""Currency"")='##' then 'EUR' else coalesce(OCRN.""CurrCode"",OCRD.""Currency"") end  ,   " & vbNewLine & _
                                "	T1.""U_MG2S_ShipCardCode" & idxGroup.ToString & """ , T1.""U_MG2S_ShipToCode" & idxGroup.ToString & """  " & vbNewLine & _
                                " ,T2.""UgpEntry"", T2.""PUoMEntry"")T0 " & vbNewLine & _
                                "Left Join ""MG2S_DVTC_vwACHATS""(0,'') Achat On Achat.""Vte""= T0.""U_MG2S_IDLine"" and T0.""WhsCode""=Achat.""WhsCode"" and T0.""ItemCode""=Achat.""ItemCode""  " & vbNewLine & _
                                "Left Join ""OUOM"" UOM On UOM.""UomEntry""= Case When T0.""UgpEntry""= -1 then -1 else T0.""PUoMEntry"" end " & vbNewLine & _
                                "where  T0.""U_MG2S_IDLine"" in (@ListOfSelected)"

                            ' Slot 1 rows are kept even without a supplier, so a sales line with
                            ' no supplier still appears once with an empty Fournisseur; slots 2 to
                            ' 4 only add rows whose card exists as a supplier, because the left
                            ' join on OCRD gives a null code otherwise.
                            If idxGroup <> 1 Then
                                StrSQL += " And coalesce(T0.""Fournisseur"",'')<>'' "
                            End If

                            ' The outer grouping is needed because purchased quantities are summed
                            ' over every joined Achat row; all other outer columns are listed so
                            ' that each sales line and slot gives one row. Two purchase rows of 5
                            ' and 7 stock units on one line thus show as 12.
                            StrSQL += "Group by T0.""ObjType"",  T0.""Fournisseur"" ,T0.""Nom"",Case When T0.""DropShip""='Y' then T0.""Client"" else T0.""LivrCardCode"" end, Case When T0.""DropShip""='Y' then T0.""ShipToCode"" else T0.""LivrToCode"" end, " & _
                                "T0.""DocEntry"", T0.""U_MG2S_IDLine"" ,T0.""ItemCode"", T0.""Dscription"",  T0.""WhsCode"" ," & vbNewLine & _
                                "T0.""UgpEntry"",UOM.""UomCode"" ," & vbNewLine & _
                                "T0.""DropShip"", T0.""Prix"", T0.""Devise"",T0.""Quantity"",T0.""UseBaseUn"",T0.""unitMsr"", T0.""NumPerMsr"" , T0.""BuyUnitMsr"", T0.""NumInBuy"" ,T0.""Livraison"", T0.""LeadTime"", T0.""VisOrder"" "

                            ' UNION goes between the four parts but not after the last; being
                            ' UNION rather than UNION ALL, it also keeps only one of any rows that
                            ' come out identical from two slots.
                            If idxGroup <> 4 Then
                                StrSQL += ControlChars.CrLf + " UNION " + ControlChars.CrLf
                            End If
                        Next idxGroup
                        '20130906 - [IXVINOR_ASATC_PLf06]+
                    Else
                        '20130711 - [IXVINOR_DMATC_AddUgp]+
                        '20130905 - [IXVINOR_]+
                        For idxGroup = 1 To 4
                            ' Same four-slot query as for quotations, but it reads sales orders
                            ' (ORDR) through the order table function and finds the parent by
                            ' DocEntry instead of DocNum; unit, price, currency, name and address
                            ' rules are unchanged.
                            StrSQL += "SELECT T0.""Nom"" ,T0.""Fournisseur"", Case When T0.""DropShip""='Y' then T0.""Client"" else T0.""LivrCardCode"" end ""Partenaire Livraison"", " & _
                            "Case When T0.""DropShip""='Y' then T0.""ShipToCode"" else T0.""LivrToCode"" end ""Adresse Livraison"",  " & vbNewLine & _
                            "T0.""DocEntry"",T0.""ObjType"",T0.""U_MG2S_IDLine"" as ""LineNum"",T0.""ItemCode"" as ""Article"",T0.""Dscription"" as ""Désignation""," & vbNewLine & _
                            "T0.""WhsCode"" ""Magasin""," & vbNewLine & _
                            "(T0.""Quantity"" * case when coalesce(T0.""UseBaseUn"",'Y') ='N' then T0.""NumPerMsr"" else 1 end) as ""Qte en Vente (U. stock)""," & vbNewLine & _
                            "Sum(coalesce(Achat.""Quantity"",0) * case when coalesce(Achat.""UseBaseUn"",'Y') ='N' then Achat.""NumPerMsr"" else 1 end) as ""Qte en Achat (U. stock)""," & vbNewLine & _
                            "(T0.""Quantity""* case when coalesce(T0.""UseBaseUn"",'Y') ='N' then T0.""NumPerMsr"" else 1 end) /T0.""NumInBuy"" as ""Quantite à créer"", " & vbNewLine & _
                            "T0.""UgpEntry"", UOM.""UomCode"" as ""Code UM"",  " & vbNewLine & _
                            "T0.""BuyUnitMsr"" as ""Unité de création"", T0.""NumInBuy"" as ""Article par unité"", T0.""NumInBuy"" as ""SvgNumPerMsr""," & vbNewLine & _
                            "T0.""Livraison"" as ""Date Livraison (Vente)""," & vbNewLine & _
                            "T0.""DropShip"" as ""Livraison Directe"",'Y' as ""Créer""," & vbNewLine & _
                            "cast(null as integer) as ""Ajouter à"",cast(null as varchar(20)) as ""Groupe"",T0.""LeadTime"" as ""Délai appro.""," & vbNewLine & _
                            "current_timestamp as ""Validation"",	" & vbNewLine & _
                            IIf(clsModules.isB1HVersion, "ADD_DAYS(T0.""Livraison"", - coalesce(T0.""LeadTime"",0)) ""Livraison"",", "DateAdd(d,- coalesce(T0.LeadTime,0),T0.Livraison) Livraison, ") & vbNewLine & _
                            "T0.""Prix""*T0.""NumInBuy"" ""Prix""," & vbNewLine & _
                            "T0.""Devise"", T0.""VisOrder"" " & vbNewLine & _
                            "FROM (select T1.""ObjType"",OCRD.""CardCode"" as ""Fournisseur""," & _
                            "case when OCRD.""U_IXVINOR_HAFromDoc""='Y' and coalesce(T1.""U_MG2S_FourName" & idxGroup.ToString & """,'')<>'' then T1.""U_MG2S_FourName" & idxGroup.ToString & """ else OCRD.""CardName"" end as ""Nom""," & _
                            "T0.""CardCode"" as ""Client"",T0.""ShipToCode"",T0.""DocNum"",T0.""DocEntry"",T1.""U_MG2S_IDLine"",T1.""ItemCode"",T2.""LeadTime""" & _
                            ",T1.""WhsCode"",T1.""Dscription"",T1.""LineStatus"",T10.""DropShip""," & _
                            "T1.""UseBaseUn"",T1.""unitMsr"",T1.""NumPerMsr"",T2.""BuyUnitMsr"",T2.""NumInBuy""," & vbNewLine & _
                            "	case when coalesce(OCRN.""CurrCode"",OCRD.""Currency"")='##' then 'EUR' else coalesce(OCRN.""CurrCode"",OCRD.""Currency"") end as ""Devise""," & vbNewLine & _
                            "	Sum(T1.""Quantity"") ""Quantity"",Min(coalesce(T1.""ShipDate"",current_timestamp)) as ""Livraison"",Min(T1.""U_MG2S_PrixHA""/case when coalesce(""UseBaseUn"",'Y') ='N' then ""NumPerMsr"" else 1 end) as ""Prix""," & _
                            " " & vbNewLine & _
                            "    T1.""U_MG2S_ShipCardCode" & idxGroup.ToString & """ as ""LivrCardCode"" , T1.""U_MG2S_ShipToCode" & idxGroup.ToString & """ as ""LivrToCode"" " & vbNewLine & _
                            "    ,T2.""UgpEntry"", T2.""PUoMEntry"", Min(T1.""DocVisOrder"") ""VisOrder"" " & vbNewLine & _
                            "	from ORDR T0   " & vbNewLine & _
                            " 	INNER JOIN ""MG2S_DVTC_vwAchatLiesCommande""(" & ParentDocEntry & ") T1 on T1.""DocEntry""=T0.""DocEntry""" & vbNewLine & _
                            " 	INNER JOIN OWHS T10 ON T1.""WhsCode"" = T10.""WhsCode"" " & vbNewLine & _
                            " 	INNER JOIN OITM T2 ON T1.""ItemCode"" = T2.""ItemCode"" and T2.""PrchseItem"" ='Y' " & vbNewLine & _
                            " 	Left Join OCRN on T1.""U_MG2S_DeviseHA""=OCRN.""CurrCode"" " & vbNewLine & _
                            " 	Left Join OCRD on T1.""U_MG2S_Four" & idxGroup.ToString & """=OCRD.""CardCode"" and OCRD.""CardType""='S' " & vbNewLine & _
                            " 	where T0.""DocEntry""=" & ParentDocEntry & " and T1.""LineStatus""='O' and T0.""CANCELED""='N' " & vbNewLine & _
                            " 	group by T1.""ObjType"",OCRD.""CardCode"",case when OCRD.""U_IXVINOR_HAFromDoc""='Y' and coalesce(T1.""U_MG2S_FourName" & idxGroup.ToString & """,'')<>'' then T1.""U_MG2S_FourName" & idxGroup.ToString & """ else OCRD.""CardName"" end,T0.""CardCode""," & _
                            "T0.""ShipToCode"",T0.""DocNum"",T0.""DocEntry"",T1.""U_MG2S_IDLine"",T1.""ItemCode"",T2.""LeadTime""" & _
                            ",T1.""WhsCode"",T1.""Dscription"",T1.""LineStatus"",T10.""DropShip"",T1.""UseBaseUn"",T1.""unitMsr"",T1.""NumPerMsr"",T2.""BuyUnitMsr"",T2.""NumInBuy""," & vbNewLine & _
                            " 	case when coalesce(OCRN.""CurrCode"",OCRD.""Currency"")='##' then 'EUR' else coalesce(OCRN.""CurrCode"",OCRD.""Currency"") end , " & vbNewLine & _
                            "	T1.""U_MG2S_ShipCardCode" & idxGroup.ToString & """ , T1.""U_MG2S_ShipToCode" & idxGroup.ToString & """ " & vbNewLine & _
                            "    ,T2.""UgpEntry"", T2.""PUoMEntry"")T0 " & vbNewLine & _
                            "Left Join ""MG2S_DVTC_vwACHATS""(0,'') Achat On Achat.""Vte""= T0.""U_MG2S_IDLine"" and T0.""WhsCode""=Achat.""WhsCode"" and T0.""ItemCode""=Achat.""ItemCode"" " & vbNewLine & _
                            "Left Join ""OUOM"" UOM On UOM.""UomEntry""= Case When T0.""UgpEntry""= -1 then -1 else T0.""PUoMEntry"" end " & vbNewLine & _
                            "where T0.""U_MG2S_IDLine"" in (@ListOfSelected) "
                            ' As for quotations, slot 1 keeps lines without a supplier so every
                            ' selected sales line shows at least once.
                            If idxGroup <> 1 Then
                                StrSQL += " And coalesce(T0.""Fournisseur"",'')<>'' "
                            End If

                            StrSQL += "Group by T0.""ObjType"",T0.""Fournisseur"",T0.""Nom"",Case When T0.""DropShip""='Y' then T0.""Client"" else T0.""LivrCardCode"" end, Case When T0.""DropShip""='Y' then T0.""ShipToCode"" else T0.""LivrToCode"" end, " & _
                            "T0.""DocEntry"",T0.""U_MG2S_IDLine"",T0.""ItemCode"", T0.""Dscription"",  T0.""WhsCode"" ," & vbNewLine & _
                            "T0.""UgpEntry"",UOM.""UomCode"" ," & vbNewLine & _
                            "T0.""DropShip"", T0.""Prix"", T0.""Devise"",T0.""Quantity"",T0.""UseBaseUn"", T0.""unitMsr"", T0.""NumPerMsr"" ,T0.""BuyUnitMsr"", T0.""NumInBuy"" ,T0.""Livraison"", T0.""LeadTime"", T0.""VisOrder"" "

                            If idxGroup <> 4 Then
                                StrSQL += ControlChars.CrLf + "UNION " + ControlChars.CrLf
                            End If
                        Next idxGroup

                        '20130711 - [IXVINOR_DMATC_AddUgp]-
                        '20130905 - [IXVINOR_]-
                    End If
                    '20130607 - [IXVINOR_ASATC_PLf01]+
                    'Chargement de toutes les lignes sélectionnées
                    If RenewSelection Then
                        ' The list starts with the dummy value 'ABC' so the IN clause is never
                        ' empty and each real value can be preceded by a comma; with rows 12 and
                        ' 15 marked, the list reads 'ABC','12','15'.
                        ListOfLine = "'ABC'"
                        For idxGroup = 0 To ZeGridAchats.DataTable.Rows.Count - 1
                            ' Only rows whose Créer Achat column is Y enter the list.
                            If ZeGridAchats.DataTable.GetValue("Créer Achat", idxGroup) = "Y" Then
                                If ListOfLine <> "" Then
                                    ListOfLine += ","
                                End If
                                ' Single quotes inside a LineNum are doubled so each value stays
                                ' inside its SQL string literal.
                                ListOfLine += "'" & ZeGridAchats.DataTable.GetValue("LineNum", idxGroup).ToString.Replace("'", "''") & "'"
                            End If
                        Next
                    End If

                    ' The placeholder @ListOfSelected is replaced by the list just built, or by
                    ' the one kept from an earlier call when no renewal is asked.
                    rst.DoQuery(StrSQL.Replace("@ListOfSelected", ListOfLine))
                    ' With no row, the method stops here with False, before DtVte is reloaded, so
                    ' the sales grid keeps its previous content and column setup.
                    If rst.EoF Then
                        Return False
                    End If
                    ' The same query text runs again into the grid's data table; the recordset run
                    ' only served to detect the empty case.
                    DtVte.ExecuteQuery(StrSQL.Replace("@ListOfSelected", ListOfLine), Nothing)

                    SBOForm.Settings.MatrixUID = "ZeLinesVte"
                    SBOForm.Settings.Enabled = True
                    ' Widths are fitted once the data is in, before columns are hidden or retyped
                    ' below.
                    ZeGridVtes.AutoResizeColumns()

                    Dim iAchat As Integer
                    Dim oColAChat As SAPbouiCOM.GridColumn
                    'Configuration des colonnes
                    For iAchat = 1 To ZeGridVtes.Columns.Count
                        ' Grid columns are indexed from 0 while the loop counts from 1.
                        oColAChat = ZeGridVtes.Columns.Item(iAchat - 1)
                        ' Only the first 20 characters of each column ID are compared, which is
                        ' why longer names appear cut in the case labels: Qte en Vente (U. stock)
                        ' matches Qte en Vente (U. sto.
                        Select Case Left(oColAChat.UniqueID, 20)
                            Case "Fournisseur", "Partenaire Livraison"
                                oColAChat.Editable = False
                                ' Supplier and delivery partner columns become read-only links to
                                ' the business partner record.
                                CType(ZeGridVtes.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oBusinessPartners
                            Case "Article"
                                oColAChat.Editable = False
                                CType(ZeGridVtes.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oItems
                            ' These technical columns stay in the data table, where their values
                            ' remain readable, but are not shown.
                            Case "DocEntry", "LineNum", "Client", "Adresse", "Magasin", "ObjType", "Livraison Directe", "UgpEntry", "SvgNumPerMsr", "VisOrder" 'DocEntry, LoineNum , Client, Magasin, ObjType, DropShip, UgpEntry
                                oColAChat.Visible = False
                            Case "Code UM"
                                ' The unit code is picked through the form's CFL_UOM
                                ' choose-from-list, which returns UomCode.
                                CType(ZeGridVtes.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "CFL_UOM"
                                CType(ZeGridVtes.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "UomCode"
                            Case "Date Livraison (Vent", "Ajouter à", "Groupe", "Validation", "Livraison", "Offre en cours", "Qte en Vente (U. sto", "Qte en Achat (U. sto", "Délai appro.", "Nom", "Adresse Livraison"
                                'Date Livraison (Vente), Ajouter à, Groupe, Affichée True=Offre non cloturée
                                oColAChat.Editable = False
                                ' For purchase document type 540000006, the code the Détail pane
                                ' labels Appel d'offre, the Groupe column is also hidden.
                                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" And oColAChat.UniqueID = "Groupe" Then
                                    oColAChat.Visible = False
                                End If
                            Case "Créer"
                                ' Créer comes from the query as 'Y', so each row starts ticked.
                                oColAChat.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                            Case "Prix", "Devise"
                                ' With the same document type 540000006, price and currency are
                                ' hidden as well.
                                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then
                                    oColAChat.Visible = False
                                End If
                                If oColAChat.UniqueID = "Devise" Then
                                    oColAChat.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    ' The currency combo is filled with every code and name from
                                    ' OCRN, reusing the recordset whose earlier result is no
                                    ' longer needed.
                                    rst.DoQuery("Select ""CurrCode"", ""CurrName"" from OCRN")
                                    While Not rst.EoF
                                        CType(ZeGridVtes.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(rst.Fields.Item(0).Value.ToString, rst.Fields.Item(1).Value.ToString)
                                        rst.MoveNext()
                                    End While
                                End If
                        End Select
                    Next iAchat

                    ' CollapseLevel 1 groups the rows by the first column, Nom, so the lines
                    ' gather under each supplier name.
                    ZeGridVtes.CollapseLevel = 1

                    RefreshGridVtes()

                    If RenewSelection Then
                        ' Every row of the freshly loaded grid is selected first, because
                        ' LoadSelectedRows and UpdateAvailableFunction then work from this
                        ' selection.
                        ZeGridVtes.Rows.SelectedRows.AddRange(0, ZeGridVtes.Rows.Count)
                        LoadSelectedRows()
                        UpdateAvailableFunction()
                    End If

                Case 2 'Achat
                    'Génération de la requête
                    Dim StrSqlUnion As String = ""
                    ' Each DocumentLine in ColDocuments, across all source keys, contributes one
                    ' SELECT through ToReqSqlString, joined with UNION ALL so identical lines are
                    ' not merged.
                    For Each tmpDocSource As String In ColDocuments.Keys
                        For Each tmpDocLine As DocumentLine In ColDocuments(tmpDocSource)
                            If StrSqlUnion <> "" Then
                                StrSqlUnion += " union all "
                            End If
                            StrSqlUnion += tmpDocLine.ToReqSqlString
                        Next tmpDocLine
                    Next tmpDocSource

                    ' The outer query keeps only lines with a positive quantity and left joins the
                    ' ship-to address (CRD1 type S) matching each line's ship partner and address
                    ' name, so lines without such an address still appear.
                    StrSQL = "Select ""Article"", ""Désignation"", ""WhsCode"" ""Magasin"", ""Qte"" , " & _
                        " ""UQCode"" as ""Code UM"" , ""Unit"" as ""Unité"" ,""UnitQte"" as ""Article par unité"" , ""Prix"", ""Devise"" from (" & _
                        StrSqlUnion & ") V  LEFT JOIN CRD1 T2 ON V.""ShipCardCode"" = T2.""CardCode"" and V.""ShipToCode"" = T2.""Address"" and T2.""AdresType"" = 'S' where V.""Qte"">0"
                    '20130711 - [IXVINOR_DMATC_AddUgp]-
                    If ZeGridAchats.Rows.SelectedRows.Count = 1 Then
                        ' The selected grid row is mapped to its data table row; a negative index
                        ' means no data row lies behind it.
                        Dim selIdx As Integer = ZeGridAchats.GetDataTableRowIndex(ZeGridAchats.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                        If selIdx >= 0 Then
                            ' Keeps the lines whose name, supplier, group, document, delivery
                            ' partner, address and validation date all match the selected row. A
                            ' line with no matching ship-to address is compared as partner '' and
                            ' address 'Standard'. Text values pass through StrClean and the date
                            ' through Date2SQL before being embedded.
                            StrSQL += " and ""Nom""='" & StrClean(ZeGridAchats.DataTable.GetValue("Nom", selIdx), False) & _
                                "' and ""Fournisseur""='" & StrClean(ZeGridAchats.DataTable.GetValue("Fournisseur", selIdx), False) & _
                                "' and ""Groupe""='" & StrClean(ZeGridAchats.DataTable.GetValue("Groupe", selIdx), False) & _
                                "' and ""Document""='" & StrClean(ZeGridAchats.DataTable.GetValue("Document", selIdx), False) & _
                                "' and Coalesce(T2.""CardCode"",'')='" & StrClean(ZeGridAchats.DataTable.GetValue("Livré à", selIdx), False) & _
                                "'  and Coalesce(T2.""Address"",'Standard')='" & StrClean(ZeGridAchats.DataTable.GetValue("Adresse", selIdx), False) & _
                                "' and ""Validation""='" & Date2SQL(ZeGridAchats.DataTable.GetValue("Validation", selIdx), False, False) & "'"
                        Else
                            ' With no data row behind the selection, 1=2 keeps the query valid but
                            ' returns no row, so the detail grid is emptied while its columns stay
                            ' defined.
                            StrSQL += " and 1=2 "
                        End If
                    Else
                        ' Zero or several selected rows give the same empty result.
                        StrSQL += " and 1=2 "
                    End If

                    DtDetatilAchat.ExecuteQuery(StrSQL & " ORDER BY ""VisOrder""", Nothing)

                    ' Item and warehouse columns become links to the item and warehouse records.
                    CType(ZeGridDetailsAchats.Columns.Item("Article"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oItems
                    CType(ZeGridDetailsAchats.Columns.Item("Magasin"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oWarehouses

                    For Each oColAChat As SAPbouiCOM.GridColumn In ZeGridDetailsAchats.Columns
                        ' Every detail column is made read-only.
                        oColAChat.Editable = False
                        If oColAChat.UniqueID <> "Prix" Then
                            If oColAChat.UniqueID = "Devise" Then
                                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then
                                End If
                            End If
                        End If
                    Next

                Case 3 'Détail
                    ' Lists the purchase lines that MG2S_DVTC_vwACHATS returns for the sales line
                    ' given as its second argument, with a stock quantity and a line amount. With
                    ' UseBaseUn N, 4 units of NumPerMsr 6 give a stock quantity of 24, and a price
                    ' of 10 gives an amount of 40.
                    StrSQL = "Select ""ObjType"" as ""Type"", Achat.""LineStatus"" as ""Statut""," & _
                            " ""CardCode"" as ""Code F."", ""CardName"" ""Fournisseur"", ""DocEntry"" as "">"", ""DocNum"" ""Document n°"", ""Quantity"" ""Qte"", " & _
                            " ""unitMsr"" ""Unité"" , ""NumPerMsr""  ""Article par Qte"", ""Quantity""*( case when coalesce(""UseBaseUn"",'Y') ='N' then ""NumPerMsr"" else 1 end) ""Qte de stock"",""Price""*""Quantity"" as ""Montant (Doc)"", ""Currency"" as ""Devise"" from ""MG2S_DVTC_vwACHATS""(0,'$Vte') Achat "
                    If ZeGridAchats.Rows.SelectedRows.Count = 1 Then
                        Dim selIdx As Integer = ZeGridAchats.GetDataTableRowIndex(ZeGridAchats.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                        If selIdx >= 0 Then
                            ' The $Vte placeholder becomes the LineNum of the one selected row;
                            ' with no single data row selected it stays in the text as it is.
                            StrSQL = StrSQL.Replace("$Vte", StrClean(ZeGridAchats.DataTable.GetValue("LineNum", selIdx), False))
                        End If
                    End If

                    DtDetatilAchat.ExecuteQuery(StrSQL, Nothing)

                    CType(ZeGridDetailsAchats.Columns.Item("Code F."), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oBusinessPartners
                    ' The > column carries DocEntry and links to the purchase order record.
                    CType(ZeGridDetailsAchats.Columns.Item(">"), SAPbouiCOM.EditTextColumn).LinkedObjectType = SAPbobsCOM.BoObjectTypes.oPurchaseOrders

                    For Each oColAChat As SAPbouiCOM.GridColumn In ZeGridDetailsAchats.Columns
                        oColAChat.Editable = False
                        Select Case oColAChat.UniqueID
                            Case "Type"
                                ' Type shows a label instead of the raw object code: 540000006
                                ' reads Appel d'offre and 22 reads Commande; other codes have no
                                ' entry.
                                ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("540000006", "Appel d'offre")
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("22", "Commande")
                            Case "Statut"
                                ' Statut maps O, C, L and P to their labels in the same way.
                                ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("O", "En cours")
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("C", "Cloturée")
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("L", "Livré")
                                CType(ZeGridDetailsAchats.Columns.Item(oColAChat.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("P", "Livré partiellement")
                        End Select
                    Next

                    ' Rows are grouped by the first column, Type.
                    ZeGridDetailsAchats.CollapseLevel = 1
            End Select
        Catch ex As Exception
            ' Any error from the queries or grid setup is shown on the status bar, prefixed with
            ' the method name, and the method returns False.
            SBOTools.SetStatusBarMessage("Assistant d'achat : LoadSelect : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        Finally
            ' The recordset is a COM object, so it is released explicitly on every exit path,
            ' including the early return of pane 1 and the catch.
            If rst IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rst) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rst)
        End Try
        Return True

    End Function
#End Region

End Class
