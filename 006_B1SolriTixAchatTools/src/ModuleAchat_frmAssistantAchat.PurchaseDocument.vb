' Builds one purchase order or purchase quotation, or a draft of either, from the sales-line
' selections behind one row of the assistant's purchase grid, or adds those lines to the existing
' purchase document that the row names. Control runs in a fixed order. Tax settings are read, the
' document is created or loaded, the source lines are gathered by a union query over ColDocuments,
' and each row becomes a document line. Line IDs are then reserved and the document is saved.
' Finally the purchase lines are linked to their sales lines, the transaction is committed, and
' queued status updates run. The result is written back to the grid row.
Imports MG2S_ClassLib
Imports MG2S_SBOClass

Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms

    ''' <summary>
    ''' Processes grid row pRowId against the sales document numbered ParentDocNum, stored in table
    ''' "O" &amp; pTableSQLVte. pFrmWait only receives progress text. pOpenDocs opens a newly
    ''' created document after success. pGenereFinalDocs chooses, for new documents only, between a
    ''' real document and a draft. The return value is "OK" on success; otherwise it is the DI error
    ''' description or the exception message, because the outer Catch turns exceptions into return
    ''' text.
    ''' </summary>
    Private Function DoValidation(pRowId As Integer, ByRef pFrmWait As IXVINOR_Waiter.clsWaiter, pOpenDocs As Boolean, pTableSQLVte As String, pGenereFinalDocs As Boolean) As String

        Try
            ' Two recordsets are needed. The main line loop walks TheRecordSet, while
            ' TheRecordSet2 runs per-line lookups; reusing one would lose the loop's cursor.
            Dim TheRecordSet As SAPbobsCOM.Recordset = DirectCast(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim TheRecordSet2 As SAPbobsCOM.Recordset = DirectCast(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Prefix of the purchase tables, used to build names such as OPOR and POR12. It
            ' switches to "PQT" whenever quotation objects are used.
            Dim TypDocACH As String = "POR"
            ' Stays empty on the update path. It is filled only when a temporary DocEntry is
            ' reserved for a new document.
            Dim IDLine As String = ""

            Dim GereDEEE As Boolean = False
            Dim GereSORECOP As Boolean = False
            ' -1 is the not-found marker. If the OEXD lookup returns something CInt cannot
            ' convert, the empty Catch keeps -1, and the checks below then refuse the run if that
            ' tax is enabled.
            Dim DEEECode As Integer = -1
            Dim SorecopCode As Integer = -1

            ' Only the first parameter row is read. If the table has no row, both taxes stay
            ' disabled and no expense codes are looked up.
            TheRecordSet.DoQuery("Select ""U_GERE_DEEE"", ""U_GERE_SORECOP"" from ""@MG2S_DVTC_PARAMS_HA""")
            If Not TheRecordSet.EoF Then
                GereDEEE = (TheRecordSet.Fields.Item(0).Value = "Y")
                GereSORECOP = (TheRecordSet.Fields.Item(1).Value = "Y")

                Try
                    DEEECode = CInt(SBOTools.GetSelect("SELECT TOP 1 ""ExpnsCode"" FROM ""OEXD"" WHERE ""U_SYMETIX_TAX"" = 'DEEE'"))
                Catch ex As Exception
                End Try

                Try
                    SorecopCode = CInt(SBOTools.GetSelect("SELECT TOP 1 ""ExpnsCode"" FROM ""OEXD"" WHERE ""U_SYMETIX_TAX"" = 'SORECOP'"))
                Catch ex As Exception
                End Try


                ' A missing or non-positive expense code stops the run here. This happens before
                ' any document object or transaction exists, so nothing needs undoing.
                If GereDEEE AndAlso DEEECode <= 0 Then
                    SBOTools.AddLog("Assitant d'achat : Paramétrage DEEE non valide", MsgType.Erreur)
                    Return "Paramétrage DEEE non valide : Veuillez identifier un code de fret DEEE"
                End If

                If GereSORECOP AndAlso SorecopCode <= 0 Then
                    SBOTools.AddLog("Assitant d'achat : Paramétrage SORECOP  non valide", MsgType.Erreur)
                    Return "Paramétrage SORECOP  non valide : Veuillez identifier un code de fret SORECOP"
                End If
            End If

            Dim StatusAssitant As String = ""
            SBOTools.AddLog("Assitant d'achat : Début de validation", MsgType.Info)

            Dim AchDocType As SAPbobsCOM.Documents

            Dim DocEntryId As String
            Dim ArticleSQLSelect As String

            Dim ToAchU_ZU As Hashtable
            Dim ToDocLnToLnID As Hashtable
            Dim ToVte_Ach As Hashtable

            Dim TmpDbl As Double
            Dim TmpQte As Double

            Dim ArticleRecordSet As Microsoft.VisualBasic.Collection
            Dim ValRecCount As Integer
            Dim ValRecToCreate As Integer

            Dim dahVte As String
            Dim SQLSelect As String
            Dim ChronoProcess As MG2S_ClassLib.clsChrono
            Dim DocObjType As String
            Dim TmpStr As String
            Dim ChronoProcessGlob As MG2S_ClassLib.clsChrono
            Dim TmpId As String
            Dim TtalVal As Double
            Dim DocEntryIdAchToDel As String
            Dim LnToLnId As Integer
            Dim LnId As Integer
            Dim Tmpi As Integer
            Dim TmpX As Integer
            Dim CollectionSql As Microsoft.VisualBasic.Collection

            '------------------------------------------------------------------------
            ' Choix du type de document d'achat
            '------------------------------------------------------------------------
            If ZeGridAchats.DataTable.GetValue("Document", pRowId) <> "Nouveau" Then
                ' An AchDocTyp value of 540000006 selects purchase quotation objects; any other
                ' value selects purchase orders. The update branch always uses the real object,
                ' because the document is loaded by key below.
                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx <> "540000006" Then
                    AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders), SAPbobsCOM.Documents)
                    ' Replaced by the real DocEntry once the document is loaded below.
                    DocEntryId = "NEWPO" & (New Random).Next(0, 99999).ToString
                    StatusAssitant = "Mise à jour d'une commande en cours"
                    SBOTools.AddLog("Assitant d'achat : Mode mise à jour de commande", MsgType.Info)
                Else
                    StatusAssitant = "Mise à jour d'un appel d'offre en cours"
                    AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations), SAPbobsCOM.Documents)
                    DocEntryId = "NEWAP" & (New Random).Next(0, 99999).ToString
                    TypDocACH = "PQT"
                    SBOTools.AddLog("Assitant d'achat : Mode mise à jour d'appel d'offre", MsgType.Info)
                End If
            Else
                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx <> "540000006" Then
                    ' For new documents, pGenereFinalDocs False creates a draft whose
                    ' DocObjectCode makes it a draft of the chosen type.
                    If pGenereFinalDocs Then
                        AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseOrders), SAPbobsCOM.Documents)
                    Else
                        AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts), SAPbobsCOM.Documents)
                        AchDocType.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseOrders
                    End If
                    StatusAssitant = "Création d'une commande en cours"
                    DocEntryId = "NEWPO" & (New Random).Next(0, 99999).ToString
                    SBOTools.AddLog("Assitant d'achat : Mode création de commande", MsgType.Info)
                Else
                    If pGenereFinalDocs Then
                        AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations), SAPbobsCOM.Documents)
                    Else
                        AchDocType = CType(clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts), SAPbobsCOM.Documents)
                        AchDocType.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseQuotations
                    End If
                    StatusAssitant = "Création d'un appel d'offre en cours"
                    DocEntryId = "NEWAP" & (New Random).Next(0, 99999).ToString
                    TypDocACH = "PQT"
                    SBOTools.AddLog("Assitant d'achat : Mode création d'appel d'offre", MsgType.Info)
                End If
                With AchDocType
                    ' Only new documents get this header comment, so updating an existing document
                    ' leaves its comments unchanged. The label is "Offre client" when
                    ' ParentDocType is "23" and "Commande client" otherwise, followed by the sales
                    ' document number and customer name.
                    .Comments = "Basé sur " + IIf(ParentDocType = "23", "Offre client", "Commande client") + " n°" + ParentDocNum + " - " + SBOTools.GetSelect("Select ""CardName"" from ""O" & pTableSQLVte & """ where ""DocNum""='" & MG2S_ClassLib.Objets.StrClean(ParentDocNum, False) & "'")
                End With
            End If

            '------------------------------------------------------------------------
            ' Lecture du document Commande client
            '------------------------------------------------------------------------
            pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Ouverture du document de vente")

            ' Converts the sales DocNum into its DocEntry, kept in dahVte and used as the key for
            ' every later sales-line query. On the new path this check runs before the reservation
            ' transaction, so failing here leaves nothing to roll back.
            TheRecordSet.DoQuery("Select ""DocEntry"" from ""O" & pTableSQLVte & """ where ""DocNum""='" & MG2S_ClassLib.Objets.StrClean(ParentDocNum, False) & "'")
            If TheRecordSet.EoF Then
                SBOTools.AddLog("Assitant d'achat : Ouverture doc source impossible", MsgType.Erreur)
                Return "Impossible d'accéder au document source n°" & ParentDocNum
            Else
                dahVte = TheRecordSet.Fields.Item(0).Value.ToString
                SBOTools.AddLog("Assitant d'achat : Ouverture doc source : Effectué", MsgType.Detail)
            End If

            '--------------------------------------------------------------------------
            ' Lecture commande achat
            '--------------------------------------------------------------------------

            If ZeGridAchats.DataTable.GetValue("Document", pRowId) <> "Nouveau" Then

                SBOTools.AddLog("Assitant d'achat : Ouverture doc achat pour mise à jour", MsgType.Info)

                pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Ouverture du document d'achat")
                ' The grid's "Document" column holds the purchase DocNum. It is converted to a
                ' DocEntry because GetByKey needs the entry, not the number.
                TheRecordSet.DoQuery("Select ""DocEntry"" from O" & TypDocACH & " T0 where T0.""DocNum""='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Document", pRowId)), False) & "'")
                If TheRecordSet.EoF Then
                    SBOTools.AddLog("Assitant d'achat : Ouverture doc achat impossible", MsgType.Erreur)
                    Return "Impossible d'accéder au document n°" + ZeGridAchats.DataTable.GetValue("Document", pRowId)
                End If
                If AchDocType.GetByKey(CInt(TheRecordSet.Fields.Item(0).Value)) = False Then
                    SBOTools.AddLog("Assitant d'achat : Ouverture doc achat impossible", MsgType.Erreur)
                    Return "Impossible d'accéder au document n°" + ZeGridAchats.DataTable.GetValue("Document", pRowId)
                End If

                ' From here DocEntryId is the real key. Line IDs reserved for this document are
                ' therefore stored directly under it, and no renaming is needed after the update.
                DocEntryId = CStr(AchDocType.DocEntry)
                ' Append an empty line so the new lines follow the lines already on the loaded
                ' document. The line-ID loop relies on the new lines being the last ValRecCount
                ' lines of the collection.
                AchDocType.Lines.Add()

                SBOTools.AddLog("Assitant d'achat : Ouverture doc achat pour mise à jour : Effectué", MsgType.Detail)

                '--------------------------------------------------------------------------
                ' Vérification DEEE/SORECOP
                '--------------------------------------------------------------------------
                SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP", MsgType.Info)

                ' For an existing document, eligibility comes from the document's own address
                ' table (POR12 or PQT12). Both taxes are switched off for this run unless its
                ' bill-to country is FR.
                If SBOTools.GetSelect("SELECT 1 FROM " & TypDocACH & "12 where ""DocEntry""=" & AchDocType.DocEntry.ToString & " and ""CountryB""='FR'") = "" Then
                    GereSORECOP = False
                    GereDEEE = False
                    SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP : Non éligible", MsgType.Detail)

                Else
                    SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP : éligible", MsgType.Detail)
                End If

            Else

                '--------------------------------------------------------------------------
                ' Création commande achat
                '--------------------------------------------------------------------------

                pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Création du document d'achat")

                SBOTools.AddLog("Assitant d'achat : Réservation DocEntry temporaire", MsgType.Info)
                ' This transaction covers only the temporary DocEntry reservation and is committed
                ' a few steps below, apart from the document save.
                SBOTools.StartTransaction()

                ' Reads the highest numeric suffix among the U_DocEntry values that start with
                ' TEMP. The '0' prefix keeps an empty suffix castable, and the filter keeps only
                ' suffixes made of numeric characters; the HANA branch uses || and an ltrim test,
                ' the other uses + and isnumeric. Example: if TEMP7 and TEMP12 exist, the maximum
                ' is 12.
                TheRecordSet.DoQuery("Select MAX(cast('0'" + IIf(clsModules.isB1HVersion, "||", "+") + "REPLACE(""U_DocEntry"", 'TEMP','') as integer)) from ""@MG2S_LINEID_HA"" where UPPER(""U_DocEntry"") Like('TEMP%') and " + IIf(clsModules.isB1HVersion, "length(ltrim(REPLACE(""U_DocEntry"", 'TEMP',''),' +-.0123456789')) = 0", " isnumeric(REPLACE(""U_DocEntry"", 'TEMP',''))=1"))
                If TheRecordSet.EoF = False Then
                    ' Continuing the example above, the new key is TEMP13. Line IDs for the new
                    ' document are stored under this key until the save renames them.
                    DocEntryId = "TEMP" & (TheRecordSet.Fields.Item(0).Value + 1).ToString
                Else
                    DocEntryId = "TEMP1"
                End If

                ' IDLine is kept so this reservation row can be deleted once the document is
                ' added. The reservation is committed just below, so it is removed only on the
                ' success path, after the save.
                IDLine = clsModuleAchat.GetNewLineId(AchDocType.DocObjectCodeEx, DocEntryId, "TEMP")

                SBOTools.AddLog("Assitant d'achat : Réservation DocEntry temporaire : Effectué : " & DocEntryId & " ID : " & IDLine, MsgType.Detail)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                SBOTools.AddLog("Assitant d'achat : Commit Réservation DocEntry", MsgType.Detail)
                '--------------------------------------------------------------------------
                ' Création de l'entete
                '--------------------------------------------------------------------------
                SBOTools.AddLog("Assitant d'achat : Création de l'entete du nouveau doc d'achat", MsgType.Info)

                ' Header fields come straight from the grid row. DocDate is the current time, and
                ' DocDueDate is the row's delivery date.
                AchDocType.CardCode = CStr(ZeGridAchats.DataTable.GetValue("Fournisseur", pRowId))
                AchDocType.CardName = CStr(ZeGridAchats.DataTable.GetValue("Nom", pRowId))
                AchDocType.DocDate = Now()
                AchDocType.DocDueDate = CDate(ZeGridAchats.DataTable.GetValue("Date Livraison", pRowId))
                AchDocType.DocCurrency = CStr(ZeGridAchats.DataTable.GetValue("Devise", pRowId))

                ' The same grid "Validation" date is used again later to filter the source lines,
                ' so the stored date and the selected lines agree.
                AchDocType.UserFields.Fields.Item("U_IXVINOR_ValDate").Value = ZeGridAchats.DataTable.GetValue("Validation", pRowId)


                If clsModules.GereMultiSociete Then
                    ' With multi-company management, the purchase document takes the branch
                    ' (BPLID) of the sales document.
                    AchDocType.BPL_IDAssignedToInvoice = CInt(SBOTools.GetSelect("Select ""BPLID"" from O" & pTableSQLVte & " where ""DocEntry"" = " & dahVte))
                End If

                ' The group number and required date are set only on quotation objects. The
                ' required date is set only when final documents are generated.
                If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then

                    If ZeGridAchats.DataTable.GetValue("Groupe", pRowId) <> "Nouveau" Then
                        AchDocType.GroupSeries = AchDocType.GroupSeries

                        ' A group is applied only when the grid names an existing one. It is set
                        ' again after the add.
                        AchDocType.GroupNumber = CInt(ZeGridAchats.DataTable.GetValue("Groupe", pRowId))
                    End If
                    If pGenereFinalDocs Then
                        AchDocType.RequriedDate = CDate(ZeGridAchats.DataTable.GetValue("Date Livraison", pRowId))
                    End If
                End If

                ' "Standard" leaves the supplier document's default ship-to. Otherwise, DirecteLiv
                ' = "Y" copies the customer and ship-to from the sales document. Any other
                ' DirecteLiv value takes "Livré à" and "Adresse" from the grid and builds Address2
                ' from the address code plus its description.
                If ZeGridAchats.DataTable.GetValue("Adresse", pRowId) <> "Standard" Then

                    If ZeGridAchats.DataTable.GetValue("DirecteLiv", pRowId) = "Y" Then
                        TheRecordSet.DoQuery("Select ""CardCode"", ""ShipToCode"", ""Address2"" from O" & pTableSQLVte & " where ""DocNum""='" & MG2S_ClassLib.Objets.StrClean(ParentDocNum, False) & "'")
                        If Not TheRecordSet.EoF Then
                            AchDocType.UserFields.Fields.Item("U_IXVINOR_ShipToCard").Value = TheRecordSet.Fields.Item("CardCode").Value
                            AchDocType.UserFields.Fields.Item("U_IXVINOR_ShipToCode").Value = TheRecordSet.Fields.Item("ShipToCode").Value
                            AchDocType.Address2 = CStr(TheRecordSet.Fields.Item("Address2").Value)
                        End If
                    Else
                        AchDocType.UserFields.Fields.Item("U_IXVINOR_ShipToCard").Value = ZeGridAchats.DataTable.GetValue("Livré à", pRowId)
                        AchDocType.UserFields.Fields.Item("U_IXVINOR_ShipToCode").Value = ZeGridAchats.DataTable.GetValue("Adresse", pRowId)
                        AchDocType.Address2 = ZeGridAchats.DataTable.GetValue("Adresse", pRowId) + vbCrLf + SBOTools.GetAddressDescription(CStr(ZeGridAchats.DataTable.GetValue("Livré à", pRowId)), CStr(ZeGridAchats.DataTable.GetValue("Adresse", pRowId)), SAPbobsCOM.BoAddressType.bo_ShipTo)
                    End If
                End If

                '--------------------------------------------------------------------------
                ' Vérification DEEE/SORECOP
                '--------------------------------------------------------------------------

                SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP", MsgType.Info)
                ' For a new document, eligibility is judged from the supplier's default bill-to
                ' address in CRD1. The taxes are turned off unless its country is FR.
                If SBOTools.GetSelect("SELECT 1 FROM OCRD T0 INNER JOIN CRD1 T1 on T1.""CardCode"" = T0.""CardCode"" and T0.""BillToDef""=T1.""Address"" and T1.""AdresType""='B' where T0.""CardCode""='" & MG2S_ClassLib.Objets.StrClean(AchDocType.CardCode, False) & "' and T1.""Country""='FR'") = "" Then
                    GereSORECOP = False
                    GereDEEE = False
                    SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP : Non éligible", MsgType.Detail)

                Else
                    SBOTools.AddLog("Assitant d'achat : Vérification de l'éligibilité DEEE/SORECOP : éligible", MsgType.Detail)
                End If
            End If
            ' This point is reached by both the update path and the new path. Everything below
            ' fills lines on whichever AchDocType was prepared.
            pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Lecture du document de vente")

            '----------------------------------------------------------------------
            ' Correspondance des zu doc achat / zu doc Vente
            '   On ne passe que les données qui ont une correspondance
            '----------------------------------------------------------------------
            SBOTools.AddLog("Assitant d'achat : Lecture des données utile pour la génération", MsgType.Info)

            ' Lecture des lignes susceptibles d'être traitée
            SBOTools.AddLog("Assitant d'achat : Lecture des achat à créer", MsgType.Detail)

            ' Récupération de l'acheteur et du gestionnaire du document
            AchDocType.SalesPersonCode = CInt(ZeGridAchats.DataTable.GetValue("Acheteur", pRowId))

            ' The owner is set only when the grid cell is not empty, because CInt cannot convert
            ' an empty string.
            If ZeGridAchats.DataTable.GetValue("Gestionnaire", pRowId) <> "" Then
                AchDocType.DocumentsOwner = CInt(ZeGridAchats.DataTable.GetValue("Gestionnaire", pRowId))
            End If
            SQLSelect = ""


            ' Each DocumentLine from every group in ColDocuments contributes one SELECT to a
            ' single UNION ALL. The WHERE clause added below then narrows the result to the lines
            ' belonging to this grid row.
            For Each KeyDocLn As String In ColDocuments.Keys
                For Each ArticleAcheter As DocumentLine In ColDocuments.Item(KeyDocLn)
                    If SQLSelect <> "" Then
                        SQLSelect &= " union all "
                    End If
                    SQLSelect &= ArticleAcheter.ToReqSqlString
                Next
            Next

            ' The LEFT JOIN resolves each line's ship-to address in CRD1. The Coalesce tests let a
            ' line with no matching ship-to row match a grid row whose "Livré à" is empty and
            ' whose "Adresse" is "Standard".
            ArticleSQLSelect = "Select V.""ObjType"", V.""LineNum"", V.""Article"", V.""Désignation"", V.""WhsCode"" ""Magasin"", V.""Qte"", V.""UQCode"" , V.""Unit"" ,V.""UnitQte"" ,V.""Prix"", V.""Devise"", V.""Livraison"" from (" & SQLSelect & ") V  LEFT JOIN CRD1 T2 ON V.""ShipCardCode"" = T2.""CardCode"" and V.""ShipToCode"" = T2.""Address"" and T2.""AdresType"" = 'S' "
            ArticleSQLSelect = ArticleSQLSelect & " Where V.""Nom""='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Nom", pRowId)), False) & _
                "' and V.""Fournisseur""='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Fournisseur", pRowId)), False) & _
                "' and V.""Groupe""='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Groupe", pRowId)), False) & _
                "' and V.""Document""='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Document", pRowId)), False) & _
                "' and Coalesce(T2.""CardCode"",'')='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Livré à", pRowId)), False) & _
                "'  and coalesce(T2.""Address"",'Standard')='" & MG2S_ClassLib.Objets.StrClean(CStr(ZeGridAchats.DataTable.GetValue("Adresse", pRowId)), False) & _
                "'   and V.""Validation""='" & MG2S_ClassLib.Objets.Date2SQL(CDate(ZeGridAchats.DataTable.GetValue("Validation", pRowId)), False, False) & "'"

            ' Ordering by VisOrder keeps the purchase lines in the order the sales lines are
            ' displayed. The line-ID loop later assigns IDs in this same order.
            ArticleSQLSelect &= " ORDER BY ""VisOrder"" "
            SBOTools.AddLog("Assitant d'achat : Correspondance des lignes (ID SolriTix vs i (set CurrentLineNum)", MsgType.Detail)

            ' Correspondance des ZU
            SBOTools.AddLog("Assitant d'achat : Correspondance des ZU Ach/Vte", MsgType.Detail)

            ' Map each purchase custom field to its sales custom field, using the active rows of
            ' @IXVINOR_DT_ZU. CUFD stores AliasID without the "U_" prefix, so the prefix is added.
            ' When one purchase field is mapped several times, the first row read wins.
            ToAchU_ZU = New Hashtable
            TheRecordSet2.DoQuery("Select 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T2.""AliasID"", 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T1.""AliasID"" " + _
                "from ""@IXVINOR_DT_ZU"" T0 " + _
                "Inner Join CUFD T1 on T0.""U_ZU_Ach"" = 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T1.""AliasID"" and T1.""TableID"" ='RDR1' " + _
                "Inner Join CUFD T2 on T0.""U_ZU_Vte"" = 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T2.""AliasID"" and T2.""TableID"" ='RDR1' " + _
                "where ""U_Actif""='Y'")
            Do While Not TheRecordSet2.EoF
                ' The key is column 1, the purchase field, and the value is column 0, the field
                ' name later read from the sales-line record.
                If ToAchU_ZU.ContainsKey(TheRecordSet2.Fields.Item(1).Value.ToString) = False Then
                    ToAchU_ZU.Add(TheRecordSet2.Fields.Item(1).Value.ToString, TheRecordSet2.Fields.Item(0).Value.ToString)
                End If
                TheRecordSet2.MoveNext()
            Loop

            ' Same mapping as above, but the source fields come from @MG2S_DVTC_LACHL. It is
            ' used only for LINK_ACH rows.
            ToVte_Ach = New Hashtable
            TheRecordSet2.DoQuery("Select  'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T2.""AliasID"",  'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T1.""AliasID"" " + _
                "from ""@IXVINOR_DT_ZU"" T0 " + _
                "Inner Join CUFD T1 on T0.""U_ZU_Ach"" = 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T1.""AliasID"" and T1.""TableID"" ='RDR1' " + _
                "Inner Join CUFD T2 on T0.""U_ZU_Vte_Ach"" = 'U_'" + IIf(clsModules.isB1HVersion, "||", "+") + "T2.""AliasID"" and T2.""TableID"" ='@MG2S_DVTC_LACHL' " + _
                "where ""U_Actif""='Y'")
            ' Built like ToAchU_ZU, but its values name columns of @MG2S_DVTC_LACHL rows.
            Do While Not TheRecordSet2.EoF
                If ToVte_Ach.ContainsKey(TheRecordSet2.Fields.Item(1).Value.ToString) = False Then
                    ToVte_Ach.Add(TheRecordSet2.Fields.Item(1).Value.ToString, TheRecordSet2.Fields.Item(0).Value.ToString)
                End If
                TheRecordSet2.MoveNext()
            Loop

            ' ValRecToCreate starts at 1 and is incremented after the message is shown. With 3
            ' rows, the progress reads 1/3, 2/3 and then 3/3.
            ValRecCount = 0
            ValRecToCreate = 1

            TheRecordSet.DoQuery(ArticleSQLSelect)
            If Not TheRecordSet.EoF Then
                ' ValRecCount is read once here and is used again by the line-ID loop to find the new lines.
                ValRecCount = TheRecordSet.RecordCount
            End If
            SBOTools.AddLog("Assitant d'achat : Ajout des " & ValRecCount.ToString & " lignes au document", MsgType.Detail)

            ToDocLnToLnID = New Hashtable
            ' Despite its name, this collection holds SQL UPDATE statements. They run only after
            ' the final commit.
            ArticleRecordSet = New Microsoft.VisualBasic.Collection

            TtalVal = 0
            TmpDbl = 0

            Do While Not TheRecordSet.EoF
                ChronoProcess = New MG2S_ClassLib.clsChrono(True, True)

                ' Récupération de l'objet utilisé
                DocObjType = TheRecordSet.Fields.Item("ObjType").Value.ToString

                pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Ajout Ligne " & ValRecToCreate.ToString & "/" & ValRecCount.ToString)

                'Preparation Objet Achat
                ValRecToCreate += 1
                ' The properties are written to the current line. That is the first line of a new
                ' document, the empty line appended to a loaded document, or the line added at the
                ' end of the previous iteration.
                With AchDocType.Lines

                    .SalesPersonCode = CInt(ZeGridAchats.DataTable.GetValue("Acheteur", pRowId))

                    .ItemCode = TheRecordSet.Fields.Item("Article").Value.ToString
                    .ItemDescription = TheRecordSet.Fields.Item("Désignation").Value.ToString
                    .WarehouseCode = TheRecordSet.Fields.Item("Magasin").Value.ToString
                    .UnitPrice = CDbl(TheRecordSet.Fields.Item("Prix").Value)
                    .Currency = TheRecordSet.Fields.Item("Devise").Value.ToString

                    .Currency = TheRecordSet.Fields.Item("Devise").Value.ToString

                    TmpQte = CDbl(TheRecordSet.Fields.Item("Qte").Value)
                    ' The unit of measure is looked up by code in OUOM. When the result is -1, the
                    ' line instead uses the free unit fields: UnitQte as units per item, Unit as
                    ' the measure name, and base units switched off.
                    .UoMEntry = CInt(SBOTools.GetSelect("SELECT ""UomEntry"" from OUOM where ""UomCode""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("UQCode").Value.ToString, False) & "'"))
                    If .UoMEntry = -1 Then
                        .UnitsOfMeasurment = CDbl(TheRecordSet.Fields.Item("UnitQte").Value)
                        .UseBaseUnits = SAPbobsCOM.BoYesNoEnum.tNO
                        .MeasureUnit = CStr(TheRecordSet.Fields.Item("Unit").Value)
                    End If

                    ' Quotation lines get only RequiredQuantity. Order lines get Quantity and a
                    ' line ShipDate taken from the row's "Livraison".
                    If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then
                        .RequiredQuantity = TmpQte
                    Else
                        .ShipDate = CDate(TheRecordSet.Fields.Item("Livraison").Value)
                        .Quantity = TmpQte
                    End If
                    ChronoProcessGlob = New MG2S_ClassLib.clsChrono(True, True)
                    ' This temporarily holds the source line ID. It is swapped for the purchase
                    ' line ID in the line-ID loop.
                    .UserFields.Fields.Item("U_MG2S_IDLine").Value = TheRecordSet.Fields.Item("LineNum").Value.ToString



                    ' The DEEE charge goes in the line's first expense entry, with the amount
                    ' computed from the item and quantity. A calculation error is rethrown with
                    ' the item code; the outer Catch then rolls back any open transaction and
                    ' returns the message.
                    If GereDEEE Then
                        .Expenses.GroupCode = 0

                        .Expenses.ExpenseCode = DEEECode
                        Try
                            .Expenses.LineTotal = SBOTools.ParamsStdO1.GetDEEEAmountForItm(.ItemCode, .Quantity)
                        Catch ex As Exception
                            Throw New Exception("Le calcul de la DEEE est en erreur pour l'article '" & .ItemCode & "' : " & vbCrLf & ex.Message)
                        End Try

                    End If

                    ' When DEEE is also enabled, Expenses.Add() creates a second entry, so the
                    ' SORECOP values do not overwrite the DEEE ones.
                    If GereSORECOP Then
                        If GereDEEE Then
                            .Expenses.Add()
                        End If

                        .Expenses.GroupCode = 1

                        .Expenses.ExpenseCode = SorecopCode
                        Try
                            .Expenses.LineTotal = SBOTools.ParamsStdO1.GetSORECOPAmountForItm(.ItemCode, .Quantity)
                        Catch ex As Exception
                            Throw New Exception("Le calcul de la SORECOP est en erreur pour l'article '" & .ItemCode & "' : " & vbCrLf & ex.Message)
                        End Try
                    End If

                    TtalVal += ChronoProcessGlob.ValueSeconds
                End With

                ' Locate the sales line that supplies the custom fields. Ordinary rows match on
                ' U_MG2S_IDLine. LINK_ACH rows match on U_MG2S_DVTC_IDLAL through the
                ' U_BaseLineNum values in @MG2S_DVTC_LACHL.
                If DocObjType <> "LINK_ACH" Then
                    ' For ordinary rows, the sales line in table pTableSQLVte & "1" is found by
                    ' DocEntry and by U_MG2S_IDLine equal to the row's LineNum.
                    TheRecordSet2.DoQuery("Select TOP 1 * from " & pTableSQLVte & "1 where ""DocEntry"" = '" & dahVte & "' and ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) & "'")
                Else
                    ' On an order, the @MG2S_DVTC_LACHL rows are looked up under the order
                    ' line's BaseEntry. On a quotation, they are looked up under the quotation
                    ' itself.
                    If pTableSQLVte = "RDR" Then
                        ' The correlated subquery compares each @MG2S_DVTC_LACHL row's U_DocEntry
                        ' with the BaseEntry of the RDR1 line under test.
                        TheRecordSet2.DoQuery("Select TOP 1 * from RDR1 where ""DocEntry"" = '" & dahVte & "' and ""U_MG2S_DVTC_IDLAL"" in (Select ""U_BaseLineNum"" from ""@MG2S_DVTC_LACHL"" where  ""U_DocEntry"" = RDR1.""BaseEntry"" and ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) & "')")
                    Else
                        TheRecordSet2.DoQuery("Select TOP 1 * from QUT1 where ""DocEntry"" = '" & dahVte & "' and ""U_MG2S_DVTC_IDLAL"" in (Select ""U_BaseLineNum"" from ""@MG2S_DVTC_LACHL"" where  ""U_DocEntry"" = '" & dahVte & "' and ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) & "')")
                    End If

                End If

                DocEntryIdAchToDel = ""
                ' When no sales line is found, the purchase line gets no mapped custom fields from
                ' it and no status update is queued.
                If TheRecordSet2.EoF = False Then
                    If DocObjType = "LINK_ACH" Then
                        If pTableSQLVte = "RDR" Then
                            ' For orders, the base document's DocEntry replaces dahVte when
                            ' reading @MG2S_DVTC_LACHL below.
                            DocEntryIdAchToDel = TheRecordSet2.Fields.Item("BaseEntry").Value.ToString
                        End If
                    End If
                    With TheRecordSet2.Fields
                        If DocObjType <> "LINK_ACH" Then
                            ' Only lines still marked NC are queued to change to AE; lines with
                            ' any other status keep it.
                            If .Item("U_MG2S_StatutHA").Value = "NC" Then
                                ' Status changes are only queued here. They run after the final
                                ' commit, so a failed save leaves the sales lines at NC.
                                ArticleRecordSet.Add("Update " & pTableSQLVte & "1 set ""U_MG2S_StatutHA""= 'AE' where ""DocEntry"" = '" & dahVte & "' and ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) & "'")
                            End If

                        End If

                        For Each ZuAch As String In ToAchU_ZU.Keys
                            ' Each mapped purchase field receives the value of its paired sales
                            ' field from the sales-line record just read.
                            AchDocType.Lines.UserFields.Fields.Item(ZuAch).Value = .Item(ToAchU_ZU.Item(ZuAch)).Value
                        Next
                    End With

                End If

                ' For LINK_ACH rows, fields from @MG2S_DVTC_LACHL are written after the
                ' sales-line fields. On any purchase field mapped by both tables, the LACHL value
                ' wins.
                If DocObjType = "LINK_ACH" Then
                    ' For order rows whose sales line was found, the BaseEntry captured above is
                    ' used; otherwise dahVte is used.
                    TheRecordSet2.DoQuery("Select TOP 1 * from ""@MG2S_DVTC_LACHL"" where ""U_DocEntry"" = '" + IIf(DocEntryIdAchToDel = "", dahVte, DocEntryIdAchToDel) + "' and ""U_MG2S_IDLine""='" + MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) + "'")
                    If TheRecordSet2.EoF = False Then
                        With TheRecordSet2.Fields
                            If .Item("U_MG2S_StatutHA").Value = "NC" Then
                                ' Queued like the sales-line update, and run after the commit
                                ' together with it.
                                ArticleRecordSet.Add("Update ""@MG2S_DVTC_LACHL"" set ""U_MG2S_StatutHA""= 'AE' where ""U_DocEntry"" = '" & dahVte & "' and ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(TheRecordSet.Fields.Item("LineNum").Value.ToString, False) & "'")
                            End If
                            For Each ZuAch As String In ToVte_Ach.Keys
                                AchDocType.Lines.UserFields.Fields.Item(ZuAch).Value = .Item(ToVte_Ach.Item(ZuAch)).Value
                            Next
                        End With
                    End If
                End If
                TmpDbl += ChronoProcess.ValueSeconds
                TheRecordSet.MoveNext()
                ' A new line is added only when another row follows, so no empty line is left at
                ' the end. The document then ends with exactly ValRecCount new lines.
                If TheRecordSet.EoF = False Then
                    AchDocType.Lines.Add()
                End If
            Loop
            '----
            SBOTools.StartTransaction()
            ' This transaction stays open until the final commit or a rollback. The line IDs
            ' reserved here, the document save and the links are therefore kept or undone
            ' together. The numeric filter skips non-numeric IDs so the cast cannot fail.
            TheRecordSet.DoQuery("Select max(Cast(""U_MG2S_LineID"" as integer)), coalesce(max(Cast(""Code"" as integer)) ,0)+1 from  ""@MG2S_LINEID_HA"" where " + IIf(clsModules.isB1HVersion, "length(ltrim(""U_MG2S_LineID"",' +-.0123456789')) = 0", " ISNUMERIC(U_MG2S_LineID)=1"))
            LnToLnId = 0
            LnId = 0
            If TheRecordSet.EoF = False Then
                LnToLnId = CInt(TheRecordSet.Fields.Item(0).Value + 1)
                LnId = CInt(TheRecordSet.Fields.Item(1).Value)
            End If

            With AchDocType.Lines
                ' The new lines are the last ValRecCount lines. Example: a loaded document with 4
                ' lines plus 3 new rows has Count 7, so Tmpi runs from 4 to 6. With no rows, the
                ' loop does not run.
                For Tmpi = .Count - ValRecCount To .Count - 1
                    pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Creation Lien Ligne " & (Tmpi + 1).ToString & "/" & .Count.ToString)
                    .SetCurrentLine(Tmpi)

                    ' U_MG2S_IDLine still holds the source line ID written with the line. It is read
                    ' here before being replaced by the new purchase line ID, so the link source
                    ' is not lost.
                    TmpStr = CStr(.UserFields.Fields.Item("U_MG2S_IDLine").Value)
                    ' The ID is registered under DocEntryId. On a new document that is the TEMP
                    ' key, which the save step renames to the real key.
                    TmpId = clsModuleAchat.SetNewLineID(AchDocType.DocObjectCodeEx, DocEntryId, .ItemCode, LnId, LnToLnId)
                    .UserFields.Fields.Item("U_MG2S_IDLine").Value = TmpId

                    CollectionSql = New Microsoft.VisualBasic.Collection
                    ' Hashtable.Add fails on an existing key, so the collection is removed and
                    ' re-added. Example: two purchase lines from source S1 give S1 mapped to [121,
                    ' 122].
                    If ToDocLnToLnID.ContainsKey(TmpStr) Then
                        CollectionSql = CType(ToDocLnToLnID.Item(TmpStr), Microsoft.VisualBasic.Collection)
                        ToDocLnToLnID.Remove(TmpStr)
                    End If
                    CollectionSql.Add(TmpId)
                    ToDocLnToLnID.Add(TmpStr, CollectionSql)

                    ' Both counters advance together, giving each new line a distinct line ID and
                    ' Code.
                    LnToLnId = LnToLnId + 1
                    LnId += 1
                Next
            End With


            Dim DoError As Boolean = False
            Dim RetVal As String = "OK"
            '--------------------------------------------------------------------------
            ' Enregistrement du document
            '--------------------------------------------------------------------------
            pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Enregistrement du document d'achat")
            SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat", MsgType.Info)
            ' An existing document is updated in place; a new one is added through
            ' SBOTools.DI.Documents.Add.
            If ZeGridAchats.DataTable.GetValue("Document", pRowId) <> "Nouveau" Then
                If AchDocType.Update() <> 0 Then
                    ' A failed save ends the open transaction with a rollback, which undoes the
                    ' line IDs reserved above. The DI error text becomes the return value.
                    If SBOTools.InTransaction Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    End If
                    RetVal = clsModules.sbocomp.GetLastErrorDescription

                    DoError = True
                End If
            Else

                If SBOTools.DI.Documents.Add(AchDocType, False) <> 0 Then
                    If SBOTools.InTransaction Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    End If
                    RetVal = clsModules.sbocomp.GetLastErrorDescription

                    DoError = True
                Else
                    SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat : Effectué", MsgType.Detail)
                    SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat : Post Ajout", MsgType.Info)

                    SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat : Suppression ID Temporaire", MsgType.Detail)
                    ' Removes the reservation row created for the TEMP key. This runs inside the
                    ' still-open transaction.
                    TheRecordSet.DoQuery("Delete from ""@MG2S_LINEID_HA"" Where ""U_MG2S_LineID""='" & IDLine & "'")

                    SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat : Mise à jour des ID", MsgType.Detail)

                    If pGenereFinalDocs Then
                        ' Line IDs reserved under the TEMP key move to the new document key. For
                        ' drafts, the key is stored with a "draft-" prefix.
                        TheRecordSet.DoQuery("Update ""@MG2S_LINEID_HA"" set ""U_DocEntry""='" & clsModules.sbocomp.GetNewObjectKey & "' where ""U_DocEntry""='" & DocEntryId & "'")

                    Else
                        TheRecordSet.DoQuery("Update ""@MG2S_LINEID_HA"" set ""U_DocEntry""='draft-" & clsModules.sbocomp.GetNewObjectKey & "' where ""U_DocEntry""='" & DocEntryId & "'")
                    End If


                    ' From here DocEntryId is the saved document's key. It is written to the grid
                    ' and used to open the form.
                    DocEntryId = clsModules.sbocomp.GetNewObjectKey

                    If SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx = "540000006" Then
                        If ZeGridAchats.DataTable.GetValue("Groupe", pRowId) <> "Nouveau" Then
                            ' The new quotation is reloaded by its key, its group number is set,
                            ' and it is updated a second time. A failure here rolls back the
                            ' transaction and reports the error like a failed save.
                            If AchDocType.GetByKey(CInt(clsModules.sbocomp.GetNewObjectKey)) Then


                                SBOTools.AddLog("Assitant d'achat : Enregistrement du document d'achat : Mise à jour du numéro de groupe d'appel", MsgType.Detail)
                                AchDocType.GroupNumber = CInt(ZeGridAchats.DataTable.GetValue("Groupe", pRowId))
                                If AchDocType.Update() <> 0 Then
                                    If SBOTools.InTransaction Then
                                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                    End If
                                    RetVal = clsModules.sbocomp.GetLastErrorDescription

                                    DoError = True
                                End If
                            End If
                        End If

                    End If

                End If
            End If

            '--------------------------------------------------------------------------
            ' Création des liens Achat/Vente
            '--------------------------------------------------------------------------
            If Not DoError Then
                SBOTools.AddLog("Assitant d'achat : Enregistrement du document de vente ", MsgType.Info)
                pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Création des liens Achat/Vente")
                SBOTools.AddLog("Assitant d'achat : Création des liens ", MsgType.Info)

                'Ajout a la liste des objets présents
                For Each SrcLnId As String In ToDocLnToLnID.Keys
                    CollectionSql = CType(ToDocLnToLnID.Item(SrcLnId), Microsoft.VisualBasic.Collection)
                    For Each DstLnId As String In CollectionSql
                        clsModuleAchat.AddLink(SrcLnId, DstLnId)
                    Next

                Next

                SBOTools.AddLog("Assitant d'achat : Commit ADD/Update document", MsgType.Detail)

                ' This commit closes the transaction opened before the line-ID reservation.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                ' The queued NC-to-AE status updates run only after the commit and outside any
                ' transaction.
                For Each CodeSql As String In ArticleRecordSet
                    TheRecordSet.DoQuery(CodeSql)
                Next

                ' The grid records the draft object type for new drafts. For final documents, or
                ' for an updated existing document, it records the AchDocTyp value instead. The
                ' same value is used as the form type when the document is opened.
                TmpX = SAPbobsCOM.BoObjectTypes.oDrafts
                If pGenereFinalDocs OrElse ZeGridAchats.DataTable.GetValue("Document", pRowId) <> "Nouveau" Then
                    TmpX = CInt(SBOForm.DataSources.UserDataSources.Item("AchDocTyp").ValueEx)
                End If
                ZeGridAchats.DataTable.SetValue("Type", pRowId, TmpX)
                ZeGridAchats.DataTable.SetValue("Doc Achat", pRowId, DocEntryId)

                If pOpenDocs Then
                    SBOTools.AddLog("Assitant d'achat : Ouverture du document d'achat créé", MsgType.Info)
                    pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Ouverture du nouveau document")
                    ' Only a newly created document is opened. An updated existing document is not
                    ' reopened, even when pOpenDocs is True.
                    If ZeGridAchats.DataTable.GetValue("Document", pRowId) = "Nouveau" Then
                        pFrmWait.SetMessage(StatusAssitant & vbCrLf & "Ouverture du nouveau document")
                        clsModules.sboapp.OpenForm(CType(TmpX, SAPbouiCOM.BoFormObjectEnum), "", DocEntryId)
                    End If
                End If

            End If
            SBOTools.AddLog("Assitant d'achat : Fin : " & RetVal, MsgType.Important)

            ' This is "OK" unless a save or group update failed, in which case it holds the DI
            ' error description.
            Return RetVal


        Catch ex As Exception
            ' Any exception, including the rethrown DEEE/SORECOP errors, rolls back the
            ' transaction if it is still open, and its message is returned as the result.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("Assitant d'achat : Fin : " & ex.Message, MsgType.Important)
            Return ex.Message
        End Try

    End Function

End Class
