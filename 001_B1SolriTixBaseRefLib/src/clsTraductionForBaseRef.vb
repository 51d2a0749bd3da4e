' Imports item translations into SAP Business One multi-language translations (OMLT) for items in
' OITM. SetMapps fills ListOfTrancodedRows, one Hashtable per file row keyed by target zone
' ("@ItemCode", "@LangCode" and translated fields), and ImportToSAP sends each row not yet "OK" to
' ImportRowNumber, then writes its status and detail back to the container. ImportRowNumber
' resolves the item through the reference table "@MG2S_DVT_OITM", checks the language against
' OLNG, and replaces the row's values in the staging table "@IXVINOR_DVT_MLT1" inside one DI
' transaction. GetFromBaseRef then copies each staged value into the item's OMLT record, and
' DropLangCodeLine is used when a value is empty. The LangCodes and OITMFieldName lookups load
' lazily once per instance and are shared by all rows.
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib

Public Class clsTraductionForBaseRef : Inherits clsObjectForBaseRef

    ''' <summary>
    ''' Cache of OLNG ShortName (upper-cased) to language Code as text; stays Nothing until
    ''' LangCodes is first read.
    ''' </summary>
    Private _LangCodes As Hashtable = Nothing
    ''' <summary>
    ''' Cache from "Field" plus upper-cased U_UDT_ZU to the OITM field alias that receives the
    ''' translation; filled on first read of OITMFieldName.
    ''' </summary>
    Private _OITMFieldName As Hashtable = Nothing

    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
    End Sub

    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", "Traduction")
    End Sub

    ''' <summary>
    ''' Returns True only when no processed row reported "ERREUR"; rows reported "IGNORE" do not
    ''' count as failures.
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        Dim ReturnValue As Boolean = False
        Dim tmpRetour() As String


        ' Cleared first so that a stop requested during an earlier import does not end this one at
        ' once.
        ImportToSAP_StopCurrentImport = False
        Dim Controleur As ContainerAccessTools = New ContainerAccessTools(pContainer)
        Dim iCount As Integer = pContainer.Rows.Count
        For i As Integer = 0 To iCount - 1
            ' Only an exact "OK" skips a row, so rows marked "TEST : OK" by a test run are
            ' imported again on a real run.
            If Controleur.ContainerReadValue("Statut Import", i) <> "OK" Then
                If Not NotifyAvancement Is Nothing Then
                    NotifyAvancement(i + 1, iCount, "Traduction de l'article " + Controleur.ContainerReadValue("ItemCode", i))
                End If

                ' The container index i is not the key of ListOfTrancodedRows; the row's "#RowNum"
                ' value is, so sorting or filtering the container does not change which data row
                ' is imported.
                Dim currentRowNumber As Integer = Controleur.ContainerReadValue("#RowNum", i)
                ' In test mode pTest is True, so ImportRowNumber rolls its transaction back and
                ' nothing stays written.
                If ImportToSAP_IsTest Then
                    tmpRetour = ImportRowNumber(currentRowNumber, ImportToSAP_WithSimulation, True)
                Else
                    tmpRetour = ImportRowNumber(currentRowNumber, ImportToSAP_WithSimulation, False)
                End If

                If ImportToSAP_IsTest Then
                    Controleur.ContainerWriteValue("Statut Import", i, "TEST : " + tmpRetour(0))
                Else
                    Controleur.ContainerWriteValue("Statut Import", i, tmpRetour(0))
                End If

                If tmpRetour(1) = "ADD" Then
                    Controleur.ContainerWriteValue("Détail", i, IIf(tmpRetour(2) = "", "Création", "Création : " + tmpRetour(2)))
                Else
                    Controleur.ContainerWriteValue("Détail", i, IIf(tmpRetour(2) = "", "Mise à jour", "Mise à jour : " + tmpRetour(2)))
                End If

                If tmpRetour(0) = "ERREUR" Then ReturnValue = True

            End If
            ' Checked after every row, including skipped ones; the flag is reset before leaving so
            ' that the next import is not stopped.
            If ImportToSAP_StopCurrentImport Then
                ImportToSAP_StopCurrentImport = False
                Exit For
            End If
        Next
        Return Not ReturnValue

    End Function

    ''' <summary>
    ''' Loads OLNG on first access. Keys are upper-cased, so callers must upper-case before lookup,
    ''' as ImportRowNumber does. Hashtable.Add throws if two ShortNames differ only by case.
    ''' </summary>
    Private ReadOnly Property LangCodes As Hashtable
        Get
            If _LangCodes Is Nothing Then
                _LangCodes = New Hashtable
                Dim SBORecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                SBORecordSet.DoQuery("SELECT ""ShortName"", ""Code"" from OLNG")
                Do While SBORecordSet.EoF = False
                    _LangCodes.Add(SBORecordSet.Fields.Item(0).Value.ToString.ToUpper, SBORecordSet.Fields.Item(1).Value.ToString)
                    SBORecordSet.MoveNext()
                Loop
                If System.Runtime.InteropServices.Marshal.IsComObject(SBORecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(SBORecordSet)
            End If
            Return _LangCodes
        End Get

    End Property
    ''' <summary>
    ''' Only reference properties with a non-empty U_OITMNAME and U_TradEnabled = 'Y' are kept. For
    ''' example, U_UDT_ZU 3 with U_OITMNAME "ItemName" gives the key "Field3". A duplicate ZU value
    ''' throws on Add.
    ''' </summary>
    Private ReadOnly Property OITMFieldName As Hashtable
        Get
            If _OITMFieldName Is Nothing Then
                _OITMFieldName = New Hashtable
                Dim SBORecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                SBORecordSet.DoQuery("SELECT ""U_UDT_ZU"", ""U_OITMNAME"" from ""@MG2S_DVT_OITM_P"" where COALESCE(""U_OITMNAME"",'')<>'' and ""U_TradEnabled""='Y' ")
                Do While SBORecordSet.EoF = False
                    _OITMFieldName.Add("Field" & SBORecordSet.Fields.Item(0).Value.ToString.ToUpper, SBORecordSet.Fields.Item(1).Value.ToString)
                    SBORecordSet.MoveNext()
                Loop
                If System.Runtime.InteropServices.Marshal.IsComObject(SBORecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(SBORecordSet)
            End If

            Return _OITMFieldName
        End Get
    End Property

    ''' <summary>
    ''' Imports one data row and returns {status, mode, message}. pWithTestSBO asks for a dry run
    ''' against a test item when the item is not yet in OITM; pTest rolls back everything at the
    ''' end.
    ''' </summary>
    Public Overloads Function ImportRowNumber(ByVal pRow As Integer, ByVal pWithTestSBO As Boolean, ByVal pTest As Boolean) As String()

        Dim SBORecordSet As SAPbobsCOM.Recordset
        SBORecordSet = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim InsCmd As SBOTools.DI.UserTables.InsertManager
        Dim InsCmdTest As SBOTools.DI.UserTables.InsertManager

        Dim ItemCodeTarget As String
        Dim ItemCodeTargetSBO As String
        Dim LangCode As String
        Dim TargetField As String
        Dim FieldSBOExist As Boolean
        Dim ListOfField As Collection


        Dim RowValues As Hashtable
        'pReturn(0) : Statut du retour : OK, IGNORE, ERREUR
        'pReturn(1) : Mode de création : ADD, UPDATE
        'pReturn(2) : Message complémentaire
        Dim pReturn() As String = {"", "ADD", ""}

        Dim pFieldOffset As Integer = 1 '1 point de champs obligatoires
        Dim boutchoTime As New clsChrono(True, True)

        Try
            ' Hashtable returns Nothing for an absent key, so a row number with no mapped values
            ' ends here as an error.
            RowValues = ListOfTrancodedRows.Item(pRow)
            If RowValues Is Nothing Then '# de Ligne inexistante
                pReturn.SetValue("ERREUR", 0)
                pReturn.SetValue("Ligne inéxistante", 2)
                Return pReturn
            End If
            Dim TestBoolean As Boolean = False

            FieldSBOExist = False
            ItemCodeTarget = Nothing
            ItemCodeTargetSBO = Nothing
            LangCode = Nothing

            ' VB Static locals keep their value between calls on this instance. StaticPropCodes
            ' holds the alias of the reference column flagged ITEMCODE; if the query finds none it
            ' stays Nothing and is queried again on the next call.
            Static StaticPropCodes As String
            Static StaticZUMap As Integer = -1

            If StaticPropCodes Is Nothing Then
                ' The concatenation operator follows isB1HVersion ("||" or "+"), so AliasID is
                ' matched against 'Field' followed by U_UDT_ZU as text, e.g. ZU 2 gives "Field2".
                SBORecordSet.DoQuery("Select T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" & IIf(isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) where Upper(T1.""U_UDT_Prop"") ='ITEMCODE'")
                If Not SBORecordSet.EoF Then StaticPropCodes = SBORecordSet.Fields.Item(0).Value.ToString
            End If

            ItemCodeTarget = RowValues.Item("@ItemCode")
            ' Replaces the file's code with the reference table's own spelling, matched without
            ' regard to case; later writes use that spelling.
            ItemCodeTarget = SBOTools.GetSelect("SELECT ""U_" & StaticPropCodes & """ from ""@MG2S_DVT_OITM"" where UPPER(""U_" & StaticPropCodes & """)='" & StrClean(ItemCodeTarget.ToUpper, False) & "' ")

            ' An item missing from the reference base is reported as IGNORE, not as an error.
            If ItemCodeTarget Is Nothing OrElse ItemCodeTarget = "" Then
                pReturn.SetValue("IGNORE", 0)
                pReturn.SetValue("Article inexistant dans la base référence", 2)
                Return pReturn
            End If

            LangCode = RowValues.Item("@LangCode")
            ' The language must be an OLNG ShortName, compared in upper case; from here on
            ' LangCode is kept upper-cased.
            If (LangCode Is Nothing) OrElse (Not LangCodes.ContainsKey(LangCode.ToUpper)) Then
                pReturn.SetValue("ERREUR", 0)
                pReturn.SetValue("Code Langue non valide", 2)
                Return pReturn
            End If
            LangCode = LangCode.ToUpper

            ' The item matches on ItemCode or U_SYMETIX_DVT_ItemCode, ignoring case. A Nothing result
            ' also compares equal to "" and counts as missing.
            ItemCodeTargetSBO = SBOTools.GetSelect("SELECT ""ItemCode"" from OITM where UPPER(""ItemCode"")='" & StrClean(ItemCodeTarget.ToUpper, False) & "' or UPPER(""U_SYMETIX_DVT_ItemCode"")='" & StrClean(ItemCodeTarget.ToUpper, False) & "'")
            ' FieldSBOExist is True when the item resolved to a row in OITM; only then is OMLT
            ' written on the real pass.
            FieldSBOExist = Not ItemCodeTargetSBO = ""

            If pWithTestSBO = True Or FieldSBOExist Then TestBoolean = True
            ' Both managers receive the same rows, so the dry pass and the real pass each flush
            ' their own copy after the dry pass is rolled back.
            InsCmd = New SBOTools.DI.UserTables.InsertManager("@IXVINOR_DVT_MLT1", 0)
            InsCmdTest = New SBOTools.DI.UserTables.InsertManager("@IXVINOR_DVT_MLT1", 0)
            ListOfField = New Collection
            ' Any key besides "@ItemCode" and "@LangCode" must be a translation-enabled field; a
            ' single unknown key fails the whole row before anything is written.
            For Each pItem As String In RowValues.Keys
                If pItem <> "@ItemCode" And pItem <> "@LangCode" Then
                    TargetField = OITMFieldName(pItem)
                    If TargetField Is Nothing OrElse TargetField = "" Then
                        pReturn.SetValue("ERREUR", 0)
                        pReturn.SetValue("Champ traduit non valide", 2)
                        Return pReturn
                    End If


                    ' Empty values are not staged, but the field is still listed, so its old
                    ' staged value is deleted and OMLT loses that language for the field.
                    If RowValues.Item(pItem) <> "" Then
                        InsCmd.Push("""U_ItemCode"",""U_LangCode"", ""U_FieldName"", ""U_FieldValue""", "'" & StrClean(ItemCodeTarget, False) & "','" & StrClean(LangCode, False) & "','" & StrClean(TargetField, False) & "','" & StrClean(RowValues.Item(pItem), False) & "'")
                        InsCmdTest.Push("""U_ItemCode"",""U_LangCode"", ""U_FieldName"", ""U_FieldValue""", "'" & StrClean(ItemCodeTarget, False) & "','" & StrClean(LangCode, False) & "','" & StrClean(TargetField, False) & "','" & StrClean(RowValues.Item(pItem), False) & "'")
                    End If

                    ListOfField.Add(TargetField, Nothing, Nothing, Nothing)
                End If
            Next

' Target of the restart after the dry pass; a new transaction begins each time.
SBOTest_Restart:
            sbocomp.StartTransaction()

            ' Deletes the staged value of every listed field for this item and language, so the
            ' inserts below replace older values.
            For Each pRTLFieldSBO In ListOfField
                SBOTools.SQLExec("DELETE FROM ""@IXVINOR_DVT_MLT1"" where ""U_FieldName""='" & StrClean(pRTLFieldSBO, False) & "' and  ""U_LangCode""='" & StrClean(LangCode, False) & "' and ""U_ItemCode""='" & StrClean(ItemCodeTarget, False) & "'")
            Next
            ' Dry pass: stage, then push each field to OMLT through the test item, then always
            ' roll back. Clearing pWithTestSBO makes the restart run the real pass. Any OMLT
            ' failure here aborts the row as an error.
            If pWithTestSBO = True AndAlso Not FieldSBOExist Then
                InsCmdTest.Flush(Nothing)
                For Each pRTLFieldSBO In ListOfField
                    If GetFromBaseRef(ItemCodeTarget, LangCode, pRTLFieldSBO, True) <> 0 Then
                        If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        pReturn.SetValue("ERREUR", 0)
                        pReturn.SetValue(LastImportErrors, 2)
                        Return pReturn
                    End If
                Next
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                pWithTestSBO = False
                GoTo SBOTest_Restart

            End If
            ' Real pass: staging rows are always written, but OMLT is updated only when the item
            ' exists in OITM; otherwise translations wait in staging.
            InsCmd.Flush(Nothing)
            If FieldSBOExist = True Then
                For Each pRTLFieldSBO In ListOfField
                    If GetFromBaseRef(ItemCodeTarget, LangCode, pRTLFieldSBO) <> 0 Then
                        If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        pReturn.SetValue("ERREUR", 0)
                        pReturn.SetValue(LastImportErrors, 2)
                        Return pReturn
                    End If
                Next
            End If
            ' Test mode discards both the staging rows and the OMLT changes; otherwise both are
            ' committed together.
            If pTest Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If
            pReturn.SetValue("OK", 0)
        Catch ex As Exception
            ' Rolls back only if a transaction is still open, since the error may come before
            ' StartTransaction or after EndTransaction.
            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            pReturn.SetValue("ERREUR", 0)
            If ex.InnerException IsNot Nothing Then
                pReturn.SetValue(ex.Message & " ( " & ex.InnerException.Message & ")", 2)

            Else
                pReturn.SetValue(ex.Message, 2)
            End If

        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(SBORecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(SBORecordSet)
        End Try

        Return pReturn

    End Function

    ''' <summary>
    ''' Replays every staged translation of an item into OMLT, one field and language per staged
    ''' row, and stops at the first non-zero result. It returns that result, or 0 when no row is
    ''' staged.
    ''' </summary>
    Public Function GetTraductionsFromBaseRef(ByVal pItemCodeBaseRef As String)

        Using sbobject As New SBOTools.DI.BusinessObjectManager(Nothing)
            Dim retour As Integer
            Dim SBORecordSet As SAPbobsCOM.Recordset
            SBORecordSet = sbobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SBORecordSet.DoQuery("Select * from ""@IXVINOR_DVT_MLT1"" where Upper(""U_ItemCode"") = UPPER('" & StrClean(pItemCodeBaseRef, False) & "')")
            Do While SBORecordSet.EoF = False And retour = 0
                retour = GetFromBaseRef(pItemCodeBaseRef, SBORecordSet.Fields.Item("U_LangCode").Value.ToString, SBORecordSet.Fields.Item("U_FieldName").Value)
                SBORecordSet.MoveNext()
            Loop
            Return retour
        End Using

    End Function

    ''' <summary>
    ''' Writes one item/field/language translation into OMLT, taking its text from the staging
    ''' table. It returns 0 on success, a DI error code, or -1 with LastImportErrors set. Empty
    ''' staged text removes that language's line.
    ''' </summary>
    Private Function GetFromBaseRef(ByVal ItemCodeBaseRef As String, ByVal LangCode As String, ByVal TargetField As String, Optional ByVal isSboTest As Boolean = False) As Integer
        '-1 = Erreur
        '0 = OK POur TOUT
        Try
            Using sbobject As New SBOTools.DI.BusinessObjectManager(sbocomp)
                Dim SBOMultiLang As SAPbobsCOM.MultiLanguageTranslations
                SBOMultiLang = sbobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMultiLanguageTranslations)
                Dim itemCode As String
                Dim retour As Integer
                Dim SBORecordSet As SAPbobsCOM.Recordset
                SBORecordSet = sbobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim SBORecordSet2 As SAPbobsCOM.Recordset
                SBORecordSet2 = sbobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                Dim exist As Boolean
                itemCode = ItemCodeBaseRef
                SBORecordSet.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") = UPPER('" & StrClean(ItemCodeBaseRef, False) & "') or  UPPER(""U_SYMETIX_DVT_ItemCode"") = UPPER('" & StrClean(ItemCodeBaseRef, False) & "')")
                ' If the code is not found in OITM, itemCode keeps the reference code, and the
                ' OMLT lookup below uses it as the key.
                If Not SBORecordSet.EoF Then itemCode = SBORecordSet.Fields.Item(0).Value.ToString

                SBOMultiLang.TableName = "OITM"
                SBOMultiLang.PrimaryKeyofobject = itemCode
                SBOMultiLang.FieldAlias = TargetField
                ' Looks for an existing translation record for this field and item, matched
                ' without regard to case.
                SBORecordSet.DoQuery("Select ""TranEntry"" from OMLT where ""TableName""='OITM' and UPPER(""FieldAlias"") = UPPER('" & StrClean(TargetField, False) & "')  and UPPER(""PK"") = UPPER('" & StrClean(itemCode, False) & "') ")
                ' Test mode with no existing translation attaches it to the resolved item if it is
                ' in OITM, otherwise to IXVINOR_DVT_TESTITEM, which is created if absent. This
                ' lets the Add run inside a transaction that the caller rolls back.
                If SBORecordSet.EoF Then

                    If isSboTest = True Then
                        SBORecordSet.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") = UPPER('" & StrClean(itemCode, False) & "')")
                        If SBORecordSet.EoF Then SBORecordSet.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"") = UPPER('IXVINOR_DVT_TESTITEM')")
                        If SBORecordSet.EoF Then
                            Dim SBOItem As SAPbobsCOM.Items
                            SBOItem = sbobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                            SBOItem.ItemCode = "IXVINOR_DVT_TESTITEM"
                            SBOItem.SalesItem = SAPbobsCOM.BoYesNoEnum.tYES
                            SBOItem.PurchaseItem = SAPbobsCOM.BoYesNoEnum.tYES
                            retour = SBOItem.Add
                            If retour <> 0 Then
                                LastImportErrors = "Echec lors de la création de l'article TEST : " & sbocomp.GetLastErrorDescription()
                                Return sbocomp.GetLastErrorCode
                            End If
                            SBOMultiLang.PrimaryKeyofobject = "IXVINOR_DVT_TESTITEM"
                        Else
                            SBOMultiLang.PrimaryKeyofobject = SBORecordSet.Fields.Item(0).Value

                        End If

                        ' A query that returns no row leaves EoF True, so the next step treats the
                        ' test translation as new and goes to Add.
                        SBORecordSet.DoQuery("Select 1 from OMLT where 1=2")
                    End If
                End If
                If Not SBORecordSet.EoF Then
                    ' Loads the existing record so that its other language lines are kept by
                    ' Update.
                    If Not SBOMultiLang.GetByKey(SBORecordSet.Fields.Item(0).Value) Then
                        LastImportErrors = "Echec lors de l'acces à la traduction existante"
                        Return -1
                    End If
                    exist = True
                Else
                    exist = False
                End If

                Dim tResource As SAPbobsCOM.TranslationsInUserLanguages
                tResource = SBOMultiLang.TranslationsInUserLanguages

                Dim myLine As Boolean = False
                Dim myLineNumber As Integer = -1
                Dim hasOtherContent = False
                ' Searches the existing lines for the OLNG code of this language; myLineNumber
                ' keeps the last match.
                If exist Then
                    For index = 0 To tResource.Count - 1
                        tResource.SetCurrentLine(index)
                        If tResource.LanguageCodeOfUserLanguage.ToString = LangCodes.Item(LangCode).ToString Then
                            myLine = True
                            myLineNumber = index
                        Else
                            hasOtherContent = True
                        End If

                    Next

                End If

                ' An existing record gets a new line only if the language is absent. A new record
                ' writes into its default first line without Add.
                If exist Then
                    If Not myLine Then
                        tResource.Add()
                    Else
                        tResource.SetCurrentLine(myLineNumber)
                    End If
                End If
                tResource.LanguageCodeOfUserLanguage = LangCodes.Item(LangCode).ToString()
                ' The text is read back from the staging table, so it depends on the Flush done
                ' earlier in the same transaction.
                tResource.Translationscontent = SBOTools.GetSelect("SELECT ""U_FieldValue"" from ""@IXVINOR_DVT_MLT1"" where Upper(""U_ItemCode"")=UPPER('" & StrClean(ItemCodeBaseRef, False) & "') and UPPER(""U_LangCode"") = UPPER('" & StrClean(LangCode, False) & "')  and UPPER(""U_FieldName"") = UPPER('" & StrClean(TargetField, False) & "')")
                ' For example, text deleted from staging on an existing record drops the line; on
                ' a new record there is nothing to add and 0 is returned.
                If tResource.Translationscontent = "" Then
                    If exist Then
                        Return DropLangCodeLine(SBOMultiLang, LangCodes.Item(LangCode), sbobject)
                    Else
                        Return 0
                    End If

                End If
                tResource = Nothing
                If exist Then
                    retour = SBOMultiLang.Update()
                Else
                    retour = SBOMultiLang.Add()
                End If

                ' Any non-zero DI result is passed back to the caller together with the DI error
                ' description.
                If retour <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription
                Return retour

            End Using
        Catch ex As Exception
            LastImportErrors = ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds a translation record without one language: copies the other lines into a new
    ''' object, removes the original, and adds the copy only if a line remains. With lines for codes
    ''' 1, 3 and 8, dropping 3 leaves a record with 1 and 8; with only 3, the record is simply
    ''' removed.
    ''' </summary>
    Private Function DropLangCodeLine(ByRef OMLT As SAPbobsCOM.MultiLanguageTranslations, ByVal pLangCode As Integer, ByRef sboobject As SBOTools.DI.BusinessObjectManager)

        Dim hasOtherContent = False
        Dim RetourForDropCode As Integer
        Dim newOMLT As SAPbobsCOM.MultiLanguageTranslations
        newOMLT = sboobject.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMultiLanguageTranslations)
        newOMLT.PrimaryKeyofobject = OMLT.PrimaryKeyofobject
        newOMLT.TableName = OMLT.TableName
        newOMLT.FieldAlias = OMLT.FieldAlias
        Dim tResource2 As SAPbobsCOM.TranslationsInUserLanguages
        tResource2 = OMLT.TranslationsInUserLanguages
        For index = 0 To tResource2.Count - 1
            tResource2.SetCurrentLine(index)
            ' hasOtherContent also marks that the new object's first line is filled, so the first
            ' kept line uses it and later ones call Add.
            If OMLT.TranslationsInUserLanguages.LanguageCodeOfUserLanguage <> pLangCode Then
                If hasOtherContent Then newOMLT.TranslationsInUserLanguages.Add()
                newOMLT.TranslationsInUserLanguages.LanguageCodeOfUserLanguage = tResource2.LanguageCodeOfUserLanguage
                newOMLT.TranslationsInUserLanguages.Translationscontent = tResource2.Translationscontent
                hasOtherContent = True
            End If
        Next
        tResource2 = Nothing
        ' Remove comes before Add. When called from ImportRowNumber, both run inside its
        ' transaction, so a failed Add is rolled back with the Remove.
        RetourForDropCode = OMLT.Remove()
        If RetourForDropCode = 0 And hasOtherContent Then
            RetourForDropCode = newOMLT.Add()
        End If
        If RetourForDropCode <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription()
        Return RetourForDropCode

    End Function

    ''' <summary>
    ''' Adds one target zone to every file row. Rows whose GetValue result is Nothing get no entry
    ''' for that zone, and a row with no values never appears in ListOfTrancodedRows. Mapping the
    ''' same zone twice throws on Hashtable.Add.
    ''' </summary>
    Public Overrides Sub SetMapps(TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)

        ListOfTrancodedColumns.Add(TargetZU, TargetField)
        ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)
        ' Row indexes run from 0 to Count - 1; an index absent from ListOfFileRow is read as an
        ' empty row.
        For RowIndex As Integer = 0 To ListOfFileRow.Count - 1
            Dim pCurrentRowValue As New Hashtable
            If ListOfFileRow.ContainsKey(RowIndex) Then pCurrentRowValue = ListOfFileRow.Item(RowIndex) 'Récupérer

            Dim pCurrentSourceValue As String = GetValue(SourceField, SourceValue, pCurrentRowValue)

            If pCurrentSourceValue IsNot Nothing Then
                Dim pCurrentZUsTargetValue As New Hashtable
                ' Removing and re-adding the row's table keeps one entry per row while it gains
                ' one zone per mapping call.
                If ListOfTrancodedRows.ContainsKey(RowIndex) Then
                    pCurrentZUsTargetValue = ListOfTrancodedRows.Item(RowIndex) 'Récupérer le cas échéant la table actuelle en création
                    ListOfTrancodedRows.Remove(RowIndex)
                End If

                pCurrentZUsTargetValue.Add(TargetZU, pCurrentSourceValue)
                ListOfTrancodedRows.Add(RowIndex, pCurrentZUsTargetValue)

            End If

        Next

    End Sub


End Class
