Public Class clsModuleAchat
    Inherits clsModules
    ''' <summary>
    ''' Menu UIDs of the context-menu entries. SBOapp_RightClickEvent adds them through
    ''' Vte_AddButton and Ach_AddButton, and SBOapp_MenuEvent compares pEvent.MenuUID against them.
    ''' Renaming one therefore changes both sides at once, but each must stay unique among the menus
    ''' of the 149, 139 and 540000988 forms.
    ''' </summary>
    Const Vte_ButtonName As String = "MG2S_AsAch"
    Const Vte_ActualisePrix As String = "MG2S_ActPx"
    Const Ach_ButtonName As String = "MG2S_MAJpx"

    ''' <summary>
    ''' Ensures the line table named by pTableName carries every purchase-related user field and
    ''' index. It returns True only when at least one field was added or relabelled; creating an
    ''' index alone leaves the result False. Each field follows one pattern: create it when absent,
    ''' otherwise compare its description with the expected text and rename it when they differ.
    ''' Repeated runs therefore change nothing once the table matches. Any failed Add, rename or
    ''' index creation throws with the company's last error, and fields created before the failure
    ''' stay in place.
    ''' </summary>
    Public Shared Function CheckInstall_ZUAssAchats(ByRef pComp As SAPbobsCOM.Company, ByVal pTableName As String) As Boolean
        ' Starts at False. Each branch that adds or renames a field sets it to True, so the caller
        ' can tell whether metadata changed and decide whether to refresh.
        CheckInstall_ZUAssAchats = False
        ' Existence is tested with the name without the U_ prefix, while the SQL in
        ' CheckSQLInstall reads the column as U_MG2S_IDLine. That column is the key joined against
        ' @MG2S_LINEID_HA and @MG2S_LINKS. Its size of 20 leaves room for the ten-digit padded IDs
        ' returned by GetNewLineId.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_IDLine") = False Then
            'Création de la zone MG2S_IDLine
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_IDLine"
            ouserfields.Description = "B1SolriTix : Clé ligne"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ouserfields.Size = 20
            ' Add returns 0 on success. Any other code becomes an exception that carries the
            ' company's last error description and code, which the Catch of the calling install
            ' routine then stores in the LastError fields.
            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_IDLine  pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            ' The metadata COM object is released right after Add instead of being left to garbage
            ' collection, since a new UserFieldsMD object is requested for each later field in
            ' this method.
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_IDLine") <> "B1SolriTix : Clé ligne" Then
            'Mise à jour de la zone MG2S_IDLine
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_IDLine", "B1SolriTix : Clé ligne") <> 0 Then Throw New Exception("Echec à la modification de UDF MG2S_IDLine  pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If
        ' ILineID is built on the MG2S_IDLine field alone, the column every view joins on. It is
        ' created only when IndexExists reports it missing, and a failure throws with the last
        ' error description.
        If MG2S_SBOClass.SBOTools.IndexExists(pTableName, "ILineID") = False Then
            'Création de l'index sur DocEntry / LineNum
            If MG2S_SBOClass.SBOTools.CreateIndex(pTableName, "ILineID", "MG2S_IDLine", False) <> 0 Then Throw New Exception("Impossible de créer l'index 'ILineID' pour la table '" & pTableName & "' : " & pComp.GetLastErrorDescription)
        End If
        Dim i As Integer
        ' This one variable serves every field created inside the loop. It is fetched again from
        ' pComp before each creation and released after each Add, so the method holds at most one
        ' such object at a time.
        Dim ouserfields1 As SAPbobsCOM.UserFieldsMD
        ' Five supplier slots per line, numbered 0 to 4. Slot 0 takes no suffix, so i = 0 gives
        ' MG2S_Four and index MG2S_IFR, while i = 3 gives MG2S_Four3, description "B1SolriTix :
        ' Fournisseur 3" and index MG2S_IFR3. These names match the U_MG2S_Four to U_MG2S_Four4
        ' columns read by the pairing views in CheckSQLInstall.
        For i = 0 To 4
            If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_Four" & IIf(i = 0, "", i.ToString)) = False Then
                'Création de la zone MG2S_Four
                ouserfields1 = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ouserfields1.TableName = pTableName
                ouserfields1.Name = "MG2S_Four" & IIf(i = 0, "", i.ToString)
                ouserfields1.Description = "B1SolriTix : Fournisseur" & IIf(i = 0, "", " " & i.ToString)
                ouserfields1.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ouserfields1.Size = 20
                If ouserfields1.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_Four" & IIf(i = 0, "", i.ToString) & "  pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString + ")")
                If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields1)
                ' Creation, like a rename, marks the result as changed. The loop continues with
                ' the index and name field of the same slot before moving to the next i.
                CheckInstall_ZUAssAchats = True
            ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_Four" & IIf(i = 0, "", i.ToString)) <> "B1SolriTix : Fournisseur" & IIf(i = 0, "", " " & i.ToString) Then
                'Mise à jour de la zone MG2S_Four
                If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_Four" & IIf(i = 0, "", i.ToString), "B1SolriTix : Fournisseur" & IIf(i = 0, "", " " & i.ToString)) <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_Four" & IIf(i = 0, "", i.ToString) & " pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                CheckInstall_ZUAssAchats = True
            End If
            ' Each supplier code field gets its own index, MG2S_IFR plus the same suffix as the
            ' field. It is created only when absent, and building it does not change the return
            ' value.
            If MG2S_SBOClass.SBOTools.IndexExists(pTableName, "MG2S_IFR" & IIf(i = 0, "", i.ToString)) = False Then
                'Création de l'index sur Founisseur
                If MG2S_SBOClass.SBOTools.CreateIndex(pTableName, "MG2S_IFR" & IIf(i = 0, "", i.ToString), "MG2S_Four" & IIf(i = 0, "", i.ToString), False) <> 0 Then Throw New Exception("Impossible de créer l'index 'MG2S_IFR" & IIf(i = 0, "", i.ToString) & "' pour la table '" & pTableName & "' : " & pComp.GetLastErrorDescription)
            End If
            ' Supplier name fields use the same slot numbering as the code fields, with size 100
            ' instead of 20.
            If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_FourName" & IIf(i = 0, "", i.ToString)) = False Then
                'Création de la zone MG2S_FourName
                ouserfields1 = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ouserfields1.TableName = pTableName
                ouserfields1.Name = "MG2S_FourName" & IIf(i = 0, "", i.ToString)
                ouserfields1.Description = "B1SolriTix : Nom fournisseur " & IIf(i = 0, "", i.ToString)
                ouserfields1.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ouserfields1.Size = 100
                If ouserfields1.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_FourName" & IIf(i = 0, "", i.ToString) & " pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields1)
                CheckInstall_ZUAssAchats = True
            ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_FourName" & IIf(i = 0, "", i.ToString)) <> "B1SolriTix : Nom fournisseur" & IIf(i = 0, "", " " & i.ToString) Then
                'Mise à jour de la zone MG2S_FourName
                If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_FourName" & IIf(i = 0, "", i.ToString), "B1SolriTix : Nom fournisseur " + IIf(i = 0, "", i.ToString)) <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_FourName" & IIf(i = 0, "", i.ToString) & " pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                CheckInstall_ZUAssAchats = True
            End If
        Next

        ' The purchase price is a float field with the price subtype. MG2S_GetLinePrice reads it
        ' together with FraisHA, DeviseHA and Rate to turn purchase amounts into unit costs in the
        ' company currency.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_PrixHA") = False Then
            'Création de la zone MG2S_PrixHA
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_PrixHA"
            ouserfields.Description = "B1SolriTix : Prix d'achat"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ouserfields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_PrixHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_PrixHA") <> "B1SolriTix : Prix d'achat" Then
            'Mise à jour de la zone MG2S_PrixHA
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_PrixHA", "B1SolriTix : Prix d'achat") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_PrixHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If

        ' The purchase fee field has the same type and subtype as the price. MG2S_GetLinePrice
        ' adds it to the price after the same currency conversion and quantity weighting.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_FraisHA") = False Then
            'Création de la zone MG2S_FraisHA
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_FraisHA"
            ouserfields.Description = "B1SolriTix : Frais d'achat"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ouserfields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_FraisHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_FraisHA") <> "B1SolriTix : Frais d'achat" Then
            'Mise à jour de la zone MG2S_FraisHA
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_FraisHA", "B1SolriTix : Frais d'achat") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_FraisHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If

        ' The purchase currency is a 10-character code. MG2S_GetLinePrice compares it with
        ' MainCurncy from OADM to decide whether price and fees must be divided by an exchange
        ' rate.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_DeviseHA") = False Then
            'Création de la zone MG2S_DeviseHA
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_DeviseHA"
            ouserfields.Description = "B1SolriTix : Devise d'achat"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ouserfields.Size = 10

            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_DeviseHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_DeviseHA") <> "B1SolriTix : Devise d'achat" Then
            'Mise à jour de la zone MG2S_DeviseHA
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_DeviseHA", "B1SolriTix : Devise d'achat") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_DeviseHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If

        ' Rate stores a per-line exchange rate with the rate subtype. When it is nonzero,
        ' MG2S_GetLinePrice divides by it instead of the ORTT rate of the document date.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_Rate") = False Then
            'Création de la zone MG2S_Rate
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_Rate"
            ouserfields.Description = "B1SolriTix : Crs. devise achat"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ouserfields.SubType = SAPbobsCOM.BoFldSubTypes.st_Rate
            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_Rate pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_Rate") <> "B1SolriTix : Crs. devise achat" Then
            'Mise à jour de la zone MG2S_Rate
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_Rate", "B1SolriTix : Crs. devise achat") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_Rate pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If

        ' The two DI fee fields are added to every table except MG2S_DVTC_LACHL. The pairing views
        ' always take U_MG2S_Frais1 and U_MG2S_Frais2 from the sales line (QUT1 or RDR1), even on
        ' LINK_ACH rows, so the link table has no need of them.
        If pTableName <> "MG2S_DVTC_LACHL" Then
            'Création de la zone MG2S_Frais1
            If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_Frais1") = False Then
                Dim ouserfields As SAPbobsCOM.UserFieldsMD
                ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ouserfields.TableName = pTableName
                ouserfields.Name = "MG2S_Frais1"
                ouserfields.Description = "B1SolriTix : Frais 1 (DI)"
                ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                ouserfields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_Frais1 pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
                CheckInstall_ZUAssAchats = True
            ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_Frais1") <> "B1SolriTix : Frais 1 (DI)" Then
                'Mise à jour de la zone MG2S_Frais1
                If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_Frais1", "B1SolriTix : Frais 1 (DI)") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_Frais1 pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                CheckInstall_ZUAssAchats = True
            End If

            'Création de la zone MG2S_Frais2
            If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_Frais2") = False Then
                Dim ouserfields As SAPbobsCOM.UserFieldsMD
                ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ouserfields.TableName = pTableName
                ouserfields.Name = "MG2S_Frais2"
                ouserfields.Description = "B1SolriTix : Frais 2 (DI)"
                ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Float
                ouserfields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_Frais2 pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
                CheckInstall_ZUAssAchats = True
            ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_Frais2") <> "B1SolriTix : Frais 2 (DI)" Then
                'Mise à jour de la zone MG2S_Frais2
                If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_Frais2", "B1SolriTix : Frais 2 (DI)") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_Frais2 pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
                CheckInstall_ZUAssAchats = True
            End If
        End If


        ' The purchase status is a two-letter code restricted to four valid values, mandatory,
        ' with default NC. New rows without a status therefore read as NC.
        If MG2S_SBOClass.SBOTools.UDFExists(pTableName, "MG2S_StatutHA") = False Then
            'Création de la zone MG2S_StatutHA
            Dim ouserfields As SAPbobsCOM.UserFieldsMD
            ouserfields = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ouserfields.TableName = pTableName
            ouserfields.Name = "MG2S_StatutHA"
            ouserfields.Description = "B1SolriTix : Statut achat"
            ouserfields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ouserfields.Size = 2
            ' Each valid value is staged by setting Value and Description and is then appended
            ' with ValidValues.Add before the next one is set. The codes registered are NC, AE, AR
            ' and OK.
            ouserfields.ValidValues.Value = "NC"
            ouserfields.ValidValues.Description = ""
            ouserfields.ValidValues.Add()
            ouserfields.ValidValues.Value = "AE"
            ouserfields.ValidValues.Description = "AO Envoyé"
            ouserfields.ValidValues.Add()
            ouserfields.ValidValues.Value = "AR"
            ouserfields.ValidValues.Description = "AO Reçu"
            ouserfields.ValidValues.Add()
            ouserfields.ValidValues.Value = "OK"
            ouserfields.ValidValues.Description = "Validée"
            ouserfields.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            ouserfields.DefaultValue = "NC"
            If ouserfields.Add <> 0 Then Throw New Exception("Echec à la création de UDF MG2S_StatutHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            If System.Runtime.InteropServices.Marshal.IsComObject(ouserfields) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ouserfields)
            CheckInstall_ZUAssAchats = True
        ElseIf MG2S_SBOClass.SBOTools.GetUDFDescription(pTableName, "MG2S_StatutHA") <> "B1SolriTix : Statut achat" Then
            'Mise à jour de la zone MG2S_StatutHA
            If MG2S_SBOClass.SBOTools.RenameUDF(pTableName, "MG2S_StatutHA", "B1SolriTix : Statut achat") <> 0 Then Throw New Exception("Echec à la Modification de UDF MG2S_StatutHA pour " & pTableName & " : " & pComp.GetLastErrorDescription & " (" & pComp.GetLastErrorCode.ToString & ")")
            CheckInstall_ZUAssAchats = True
        End If

        ' MG2S_IST indexes the status field. Like the other indexes, it is created only when
        ' missing, and its creation does not set the return value.
        If MG2S_SBOClass.SBOTools.IndexExists(pTableName, "MG2S_IST") = False Then
            If MG2S_SBOClass.SBOTools.CreateIndex(pTableName, "MG2S_IST", "MG2S_StatutHA", False) <> 0 Then Throw New Exception("Impossible de créer l'index 'MG2S_IST' pour la table '" & pTableName & "' : " & pComp.GetLastErrorDescription)
        End If
    End Function

    ''' <summary>
    ''' Installs the module's user tables, fields and formatted searches. Modif is ByRef and only
    ''' combined with Or, so a True set earlier by another caller survives, and the caller learns
    ''' whether anything changed. The method returns False with LastErrorCode, LastErrorDescription
    ''' and LastErrorSource filled on the first failure, without running the remaining steps.
    ''' </summary>
    Public Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Try
            'Ajout de champs utilisateur
            Call ResetError()

            ' Field and table definitions are loaded from dvtc_Achats.o1umd in the application
            ' folder. The boolean flags and the two Nothing arguments are passed unchanged to
            ' SBOTools.CheckInstall.
            Modif = Modif Or MG2S_SBOClass.SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\dvtc_Achats.o1umd", True, False, True, True, Nothing, Nothing)
            ' The DEEE and SORECOP parameter checks also feed their change flag into Modif. They
            ' run even when Modif is already True, because the VB Or operator evaluates both
            ' operands.
            Modif = Modif Or MG2S_SBOClass.SBOTools.ParamsStdO1.CheckInstallDEEE
            Modif = Modif Or MG2S_SBOClass.SBOTools.ParamsStdO1.CheckInstallSORECOP

            'Recherche Article
            Dim pQuery As String
            ' Item lookup for column "Nouveau code" of grid ZeGrid. It lists items not frozen (a
            ' null frozenFor counts as not frozen) whose code starts with the typed text, compared
            ' in upper case, with * acting as a wildcard. For example, typing "ab*2 " becomes
            ' "AB*2", then "AB%2", then '%' is appended, so the filter is LIKE 'AB%2%'. The string
            ' concatenation operator is || when isB1HVersion is set and + otherwise.
            pQuery = "select ""ItemCode"", ""ItemName"" , ""OnHand"" " & vbNewLine _
                & "from ""MG2S_DVT_ListeArticles"" " & vbNewLine _
                & "where coalesce(""frozenFor"",'N') = 'N' " & vbNewLine _
                & "and UPPER(""ItemCode"") Like(replace(rtrim(UPPER($[$ZeGrid.Nouveau code.0])),'*','%')" & IIf(clsModules.isB1HVersion, "||", "+") & "'%')"
            ' The search is attached to form type MG2S_SelLines, item ZeGrid, column "Nouveau
            ' code". A non-zero result means the search could not be created or updated, and the
            ' method stops before the second search.
            If MG2S_SBOClass.SBOTools.CheckFormatedSearch("MG2S_DVTC", "Liste articles", pQuery, "MG2S_SelLines", "ZeGrid", "Nouveau code", , False) <> 0 Then
                'Création de la recherche formatée
                Call sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                LastErrorSource = "Création FMS Liste articles"
                Return False
            End If

            'Vérification de la mise à jour des prix.
            If MG2S_SBOClass.SBOTools.CheckFormatedSearch("MG2S_DVTC", "Vérification MAJ Prix", "select '' ""Message"" From PQT1 where ""DocEntry""=@@DocEntry and ""LineNum""=@@LineNum", , , "-1", , False) <> 0 Then
                'Création de la recherche formatée
                Call sbocomp.GetLastError(LastErrorCode, LastErrorDescription)
                ' The second search is handled the same way. Its query refers to the current PQT1
                ' line through the @@DocEntry and @@LineNum placeholders.
                LastErrorSource = "Création FMS Vérification MAJ Prix"
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception is turned into the LastError fields with code -1 and its message,
            ' source and stack trace, and the method returns False instead of propagating it.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            LastStackTrace = ex.StackTrace

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates each SQL object the purchase module depends on, but only when SQL_ObjectExist
    ''' reports it missing. An existing object is never altered, so edits to the SQL text below
    ''' reach only databases where the object does not exist yet. Order matters: MG2S_GetLinePrice
    ''' selects from MG2S_DVTC_vwAchatLiesDevis, which this method creates first. The first failing
    ''' statement raises an exception that the Catch turns into LastError, leaving the objects
    ''' created before it in place.
    ''' </summary>
    Public Overrides Function CheckSQLInstall(Optional ByVal pForce As Boolean = False) As Boolean
        Try
            'Mise à jour des éléments structurels SQL
            If MG2S_SBOClass.SBOTools.SQL_ObjectExist("MG2S_DVTC_vwACHATS") = False Then
                ' isB1HVersion selects SQLScript syntax (quoted identifiers, a declared return
                ' table, :parameters, || concatenation) over T-SQL (@parameters, bracketed names,
                ' + concatenation). Both branches return the same column list.
                If isB1HVersion Then
                    ' Table function listing open lines of non-cancelled purchase quotations
                    ' (PQT1/OPQT) and purchase orders (POR1/OPOR). A line must be linked to a
                    ' sales line through @MG2S_LINKS and registered in @MG2S_LINEID_HA for its own
                    ' document, object type and item. DocEntry = 0 and Vte = '' each switch off
                    ' their filter. Quotation lines fall back to PQTReqQty when Quantity is 0, and
                    ' their price is the line total divided by PQTReqQty: LineTotal 250 with
                    ' PQTReqQty 10 on a EUR document gives 25. Other currencies use TotalFrgn, and
                    ' a zero divisor gives price 0.
                    ADOcnSBO.Execute("CREATE FUNCTION ""MG2S_DVTC_vwACHATS""( DocEntry int,  vte nvarchar(30)) " & vbNewLine _
                                     & "returns TABLE (  " & vbNewLine _
                                     & "      ""CardCode"" NVARCHAR(100),  " & vbNewLine _
                                     & "      ""CardName"" NVARCHAR(250),   " & vbNewLine _
                                     & "      ""DocNum"" INTEGER,  " & vbNewLine _
                                     & "      ""DocEntry"" INTEGER,  " & vbNewLine _
                                     & "      ""DocRate"" NUMERIC(19,6),  " & vbNewLine _
                                     & "      ""ObjType"" NVARCHAR(20),   " & vbNewLine _
                                     & "      ""WhsCode"" NVARCHAR(8),   " & vbNewLine _
                                     & "      ""ItemCode"" NVARCHAR(20),  " & vbNewLine _
                                     & "      ""Quantity"" NUMERIC(19,6),  " & vbNewLine _
                                     & "      ""unitMsr"" NVARCHAR(100),   " & vbNewLine _
                                     & "      ""NumPerMsr"" NUMERIC(19,6),  " & vbNewLine _
                                     & "      ""UseBaseUn"" VARCHAR(1),  " & vbNewLine _
                                     & "      ""Price"" NUMERIC(19,6),   " & vbNewLine _
                                     & "      ""U_MG2S_PrixHA"" NUMERIC(19,6),  " & vbNewLine _
                                     & "      ""U_MG2S_DeviseHA"" NVARCHAR(10),  " & vbNewLine _
                                     & "      ""U_MG2S_FraisHA"" NUMERIC(19,6),   " & vbNewLine _
                                     & "      ""Currency"" NVARCHAR(3),  " & vbNewLine _
                                     & "      ""Vte"" NVARCHAR(30),  " & vbNewLine _
                                     & "      ""LineStatus"" VARCHAR(1),  " & vbNewLine _
                                     & "      ""StatutHA"" NVARCHAR(10) " & vbNewLine _
                                     & " ) " & vbNewLine _
                                     & "LANGUAGE SQLSCRIPT  " & vbNewLine _
                                     & "SQL SECURITY INVOKER AS  " & vbNewLine _
                                     & "BEGIN " & vbNewLine _
                                     & "RETURN SELECT T2.""CardCode"", T2.""CardName"", T2.""DocNum"", T0.""DocEntry"", T2.""DocRate"",  " & vbNewLine _
                                     & "     T0.""ObjType"", T0.""WhsCode"", T0.""ItemCode"",CASE WHEN T0.""Quantity"" = 0 THEN T0.""PQTReqQty"" ELSE T0.""Quantity"" END AS ""Quantity"", T0.""unitMsr"", T0.""NumPerMsr"", T0.""UseBaseUn"",  " & vbNewLine _
                                     & "     CASE WHEN T0.""PQTReqQty"" > 0 THEN CASE WHEN T2.""DocCur"" <> 'EUR' THEN T0.""TotalFrgn"" ELSE T0.""LineTotal"" END / T0.""PQTReqQty"" ELSE 0 END AS ""Price"",  " & vbNewLine _
                                     & "     T0.""U_MG2S_PrixHA"", T0.""U_MG2S_DeviseHA"", T0.""U_MG2S_FraisHA"", " & vbNewLine _
                                     & "     T2.""DocCur"" AS ""Currency"", T1.""U_LineID_Vte"" AS ""Vte"", T0.""LineStatus"", T0.""U_MG2S_StatutHA"" AS ""StatutHA""  " & vbNewLine _
                                     & "     FROM PQT1 T0  " & vbNewLine _
                                     & "     INNER JOIN ""@MG2S_LINKS"" T1 ON T1.""U_LineID_Ach"" = T0.""U_MG2S_IDLine""  " & vbNewLine _
                                     & "     INNER JOIN OPQT T2 ON T0.""DocEntry"" = T2.""DocEntry""  " & vbNewLine _
                                     & "     INNER JOIN ""@MG2S_LINEID_HA"" T3 ON T0.""U_MG2S_IDLine"" = T3.""U_MG2S_LineID"" AND T3.""U_DocEntry"" = CAST(T0.""DocEntry"" AS varchar(20)) AND T3.""U_DocType"" = T0.""ObjType"" AND T3.""U_ItemCode"" = T0.""ItemCode""  " & vbNewLine _
                                     & "     WHERE T2.""CANCELED"" = 'N' AND T0.""LineStatus"" = 'O'  " & vbNewLine _
                                     & "     and (DocEntry = T2.""DocEntry"" or DocEntry =0) and ( T1.""U_LineID_Vte""= Vte or Vte='')  " & vbNewLine _
                                     & "     UNION ALL  " & vbNewLine _
                                     & "     SELECT T2.""CardCode"", T2.""CardName"", T2.""DocNum"", T0.""DocEntry"", T2.""DocRate"", " & vbNewLine _
                                     & "     T0.""ObjType"", T0.""WhsCode"", T0.""ItemCode"", T0.""Quantity"", T0.""unitMsr"", T0.""NumPerMsr"", T0.""UseBaseUn"", " & vbNewLine _
                                     & "     CASE WHEN T0.""Quantity"" > 0 THEN CASE WHEN T2.""DocCur"" <> 'EUR' THEN T0.""TotalFrgn"" ELSE T0.""LineTotal"" END / T0.""Quantity"" ELSE 0 END,  " & vbNewLine _
                                     & "     T0.""U_MG2S_PrixHA"", T0.""U_MG2S_DeviseHA"", T0.""U_MG2S_FraisHA"",  " & vbNewLine _
                                     & "     T2.""DocCur"", T1.""U_LineID_Vte"" AS ""Vte"",  " & vbNewLine _
                                     & "     T0.""LineStatus"", T0.""U_MG2S_StatutHA"" FROM POR1 T0  " & vbNewLine _
                                     & "     INNER JOIN ""@MG2S_LINKS"" T1 ON T1.""U_LineID_Ach"" = T0.""U_MG2S_IDLine""  " & vbNewLine _
                                     & "     INNER JOIN OPOR T2 ON T0.""DocEntry"" = T2.""DocEntry""  " & vbNewLine _
                                     & "     INNER JOIN ""@MG2S_LINEID_HA"" T3 ON T0.""U_MG2S_IDLine"" = T3.""U_MG2S_LineID"" AND T3.""U_DocEntry"" = CAST(T0.""DocEntry"" AS varchar(20)) AND T3.""U_DocType"" = T0.""ObjType"" AND T3.""U_ItemCode"" = T0.""ItemCode""  " & vbNewLine _
                                     & "     WHERE T2.""CANCELED"" = 'N' AND T0.""LineStatus"" = 'O' " & vbNewLine _
                                     & "     and (DocEntry = T2.""DocEntry"" or DocEntry =0) and ( T1.""U_LineID_Vte""= Vte or Vte='') ; " & vbNewLine _
                                     & "END")
                Else
                    ' T-SQL version of the same inline function. It uses identical joins, filters
                    ' and price rules, with @DocEntry and @Vte as parameters and columns named by
                    ' aliases instead of a declared return table.
                    ADOcnSBO.Execute("Create Function MG2S_DVTC_vwACHATS (@DocEntry int, @Vte varchar(30)) " & vbNewLine _
                                     & "returns table  " & vbNewLine _
                                     & "as return " & vbNewLine _
                                     & "SELECT T2.CardCode,T2.CardName, T2.DocNum, T0.[DocEntry],T2.DocRate,  " & vbNewLine _
                                     & "T0.ObjType, T0.WhsCode, T0.[ItemCode], case when T0.Quantity=0 then T0.[PQTReqQty] else T0.Quantity end Quantity,  T0.[unitMsr], T0.NumPerMsr  , T0.usebaseUn,  " & vbNewLine _
                                     & "CASE when T0.[PQTReqQty] >0 then case when T2.DocCur<>'EUR' then T0.TotalFrgn else T0.LineTotal end /T0.[PQTReqQty] else 0 end Price ,     " & vbNewLine _
                                     & "T0.U_MG2S_PrixHA , T0.U_MG2S_DeviseHA , T0.U_MG2S_FraisHA ,  " & vbNewLine _
                                     & "T2.DocCur Currency, T1.[U_LineID_Vte] Vte, T0.[LineStatus], T0.[U_MG2S_StatutHA] StatutHA FROM PQT1 T0    " & vbNewLine _
                                     & "inner join [@MG2S_LINKS]  T1 on T1.[U_LineID_Ach]=T0.[U_MG2S_IDLine]  " & vbNewLine _
                                     & "INNER JOIN OPQT T2 ON T0.DocEntry = T2.DocEntry     " & vbNewLine _
                                     & "Inner join [@MG2S_LINEID_HA] T3 on T0.U_MG2S_IDLine=T3.U_MG2S_LineID and T3.U_DocEntry=cast(T0.DocEntry  as Varchar(20)) and T3.U_DocType=T0.OBJType and T3.U_ItemCode=T0.ItemCode     " & vbNewLine _
                                     & "WHERE T2.[CANCELED] ='N' and T0.[LineStatus] ='O'   " & vbNewLine _
                                     & "and (@DocEntry = T2.DocEntry or @DocEntry =0) and ( T1.[U_LineID_Vte]= @Vte or @Vte='') " & vbNewLine _
                                     & "union all   " & vbNewLine _
                                     & "SELECT T2.CardCode,T2.CardName, T2.DocNum, T0.[DocEntry],T2.DocRate,  " & vbNewLine _
                                     & "T0.ObjType, T0.WhsCode, T0.[ItemCode], T0.Quantity,  T0.[unitMsr], T0.NumPerMsr  , T0.usebaseUn,  " & vbNewLine _
                                     & "CASE when T0.Quantity >0 then case when T2.DocCur<>'EUR' then T0.TotalFrgn else T0.LineTotal end /T0.Quantity else 0 end  ,     " & vbNewLine _
                                     & "T0.U_MG2S_PrixHA , T0.U_MG2S_DeviseHA , T0.U_MG2S_FraisHA ,  " & vbNewLine _
                                     & "T2.DocCur , T1.[U_LineID_Vte] Vte,   " & vbNewLine _
                                     & "T0.[LineStatus], T0.[U_MG2S_StatutHA] FROM POR1 T0     " & vbNewLine _
                                     & "inner join [@MG2S_LINKS]  T1 on T1.[U_LineID_Ach]=T0.[U_MG2S_IDLine]  " & vbNewLine _
                                     & "INNER JOIN OPOR T2 ON T0.DocEntry = T2.DocEntry     " & vbNewLine _
                                     & "Inner join [@MG2S_LINEID_HA] T3 on T0.U_MG2S_IDLine=T3.U_MG2S_LineID and T3.U_DocEntry=cast(T0.DocEntry  as Varchar(20)) and T3.U_DocType=T0.OBJType and T3.U_ItemCode=T0.ItemCode     " & vbNewLine _
                                     & "WHERE T2.[CANCELED] ='N' and T0.[LineStatus] ='O'   and (@DocEntry = T2.DocEntry or @DocEntry =0) and ( T1.[U_LineID_Vte]= @Vte or @Vte='')")
                End If
            End If

            'Appairage des lignes d'offres (Prix et frais repris sur le lien avec les achats)
            If MG2S_SBOClass.SBOTools.SQL_ObjectExist("MG2S_DVTC_vwAchatLiesDevis") = False Then
                Dim pQuery As String
                ' MG2S_DVTC_vwAchatLiesDevis returns two exclusive sets joined by UNION ALL. A
                ' quotation line with no matching @MG2S_DVTC_LACHL row appears as itself. A line
                ' that has link rows is replaced by one row per link, with ObjType 'LINK_ACH'.
                If isB1HVersion Then
                    ' In the LINK_ACH branch, LineNum carries the link row's Code. Item,
                    ' suppliers, ship-to codes, quantity, PrixHA, FraisHA and DeviseHA come from
                    ' @MG2S_DVTC_LACHL, while SalQty, Frais1, Frais2, Coef, CoefH and Rate come
                    ' from the quotation line. Matching uses the link's U_DocEntry and
                    ' U_BaseLineNum against the line's DocEntry and U_MG2S_DVTC_IDLAL. For
                    ' example, a 10-unit line with three link rows yields three rows, each with
                    ' SalQty 10 and its own quantity. DocLineNum keeps the quotation LineNum so
                    ' MG2S_GetLinePrice can sum all rows of one line.
                    pQuery = "CREATE function ""MG2S_DVTC_vwAchatLiesDevis"" (DocEntry int)  " & vbNewLine _
                           & "returns table (""ObjType"" varchar(10) ,  " & vbNewLine _
                           & " ""DocLineNum"" int,  " & vbNewLine _
                           & " ""DocVisOrder"" int,  " & vbNewLine _
                           & " ""LineNum"" varchar(30), " & vbNewLine _
                           & " ""ItemCode"" nvarchar(100) , " & vbNewLine _
                           & " ""Dscription"" nvarchar(250), " & vbNewLine _
                           & " ""DocEntry"" int , " & vbNewLine _
                           & " ""LineType"" nvarchar(10), " & vbNewLine _
                           & " ""U_MG2S_Four"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_FourName"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_Four1"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_FourName1"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_Four2"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_FourName2"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_Four3"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_FourName3"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_Four4"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_FourName4"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode1"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode1"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode2"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode2"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode3"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode3"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode4"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode4"" nvarchar(250), " & vbNewLine _
                           & " ""U_MG2S_IDLine"" nvarchar(100), " & vbNewLine _
                           & " ""WhsCode"" nvarchar(100), " & vbNewLine _
                           & " ""LineStatus"" nvarchar(10), " & vbNewLine _
                           & " ""UseBaseUn"" Char(1), " & vbNewLine _
                           & " ""unitMsr"" nvarchar(100), " & vbNewLine _
                           & " ""NumPerMsr"" Numeric(19,6), " & vbNewLine _
                           & " ""Quantity"" Numeric(19,6), " & vbNewLine _
                           & " ""SalQty"" Numeric(19,6), " & vbNewLine _
                           & " ""ShipDate"" timestamp,  " & vbNewLine _
                           & " ""U_MG2S_Frais1"" Numeric(19,6),  " & vbNewLine _
                           & " ""U_MG2S_Frais2"" Numeric(19,6) , " & vbNewLine _
                           & " ""U_MG2S_Coef"" Numeric(19,6) , " & vbNewLine _
                           & " ""U_MG2S_CoefH"" Numeric(19,6) , " & vbNewLine _
                           & " ""U_MG2S_FraisHA"" Numeric(19,6) , " & vbNewLine _
                           & " ""U_MG2S_PrixHA"" Numeric(19,6), " & vbNewLine _
                           & " ""U_MG2S_DeviseHA"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_Rate"" Numeric(19,6) " & vbNewLine _
                           & " ) " & vbNewLine _
                           & "LANGUAGE SQLSCRIPT  " & vbNewLine _
                           & "SQL SECURITY INVOKER AS  " & vbNewLine _
                           & "BEGIN " & vbNewLine _
                           & "	RETURN  " & vbNewLine _
                           & " 	SELECT CAST(T1.""ObjType"" AS varchar(10)) AS ""ObjType"", T1.""LineNum"" AS ""DocLineNum"", T1.""VisOrder"" AS ""DocVisOrder"",  CAST(T1.""LineNum"" AS varchar(30)) AS ""LineNum"", T1.""ItemCode"", T1.""Dscription"", T1.""DocEntry"", T1.""LineType"", T1.""U_MG2S_Four"", T1.""U_MG2S_FourName"", T1.""U_MG2S_Four1"", T1.""U_MG2S_FourName1"", T1.""U_MG2S_Four2"", T1.""U_MG2S_FourName2"", T1.""U_MG2S_Four3"", T1.""U_MG2S_FourName3"",  " & vbNewLine _
                           & "  T1.""U_MG2S_Four4"", T1.""U_MG2S_FourName4"", " & vbNewLine _
                           & "  T1.""U_MG2S_ShipCardCode1"", T1.""U_MG2S_ShipToCode1"" , T1.""U_MG2S_ShipCardCode2"", T1.""U_MG2S_ShipToCode2"" , T1.""U_MG2S_ShipCardCode3"", T1.""U_MG2S_ShipToCode3"" , T1.""U_MG2S_ShipCardCode4"", T1.""U_MG2S_ShipToCode4"" ,     " & vbNewLine _
                           & "  T1.""U_MG2S_IDLine"", T1.""WhsCode"", T1.""LineStatus"", T1.""UseBaseUn"", T1.""unitMsr"", T1.""NumPerMsr"", T1.""Quantity"", T1.""Quantity"" AS ""SalQty"", T1.""ShipDate"", T1.""U_MG2S_Frais1"", T1.""U_MG2S_Frais2"", T1.""U_MG2S_Coef"", T1.""U_MG2S_CoefH"", T1.""U_MG2S_FraisHA"", T1.""U_MG2S_PrixHA"", T1.""U_MG2S_DeviseHA"", T1.""U_MG2S_Rate""  " & vbNewLine _
                           & "  FROM QUT1 T1 " & vbNewLine _
                           & "  LEFT OUTER JOIN ""@MG2S_DVTC_LACHL"" T2 ON T2.""U_DocEntry"" = T1.""DocEntry"" AND T2.""U_BaseLineNum"" = T1.U_MG2S_DVTC_IDLAL " & vbNewLine _
                           & "  WHERE (T1.""DocEntry"" = :DocEntry or :DocEntry=0) AND T2.""Code"" IS NULL  " & vbNewLine _
                           & " 	UNION ALL " & vbNewLine _
                           & " 	SELECT 'LINK_ACH' AS ""ObjType"", T1.""LineNum"" AS ""DocLineNum"", T1.""VisOrder"" AS ""DocVisOrder"",  CAST(T2.""Code"" AS varchar(30)) AS ""LineNum"", T2.""U_ItemCode"", T2.""U_Dscription"", T1.""DocEntry"", T1.""LineType"", T2.""U_MG2S_Four"", T2.""U_MG2S_FourName"", T2.""U_MG2S_Four1"", T2.""U_MG2S_FourName1"", T2.""U_MG2S_Four2"", T2.""U_MG2S_FourName2"", T2.""U_MG2S_Four3"", T2.""U_MG2S_FourName3""," & vbNewLine _
                           & "  T2.""U_MG2S_Four4"", T2.""U_MG2S_FourName4"", " & vbNewLine _
                           & "  T2.""U_MG2S_ShipCardCode1"", T2.""U_MG2S_ShipToCode1"" , T2.""U_MG2S_ShipCardCode2"", T2.""U_MG2S_ShipToCode2"" , T2.""U_MG2S_ShipCardCode3"", T2.""U_MG2S_ShipToCode3"" , T2.""U_MG2S_ShipCardCode4"", T2.""U_MG2S_ShipToCode4"" ,     " & vbNewLine _
                           & "  T2.""U_MG2S_IDLine"", T1.""WhsCode"", T1.""LineStatus"", 'N' AS ""usebaseUn"", CAST(NULL AS nvarchar(20)) AS ""unitMsr"", T2.""U_NumPerMsr"", T2.""U_Quantity"", T1.""Quantity"" AS ""SalQty"", T1.""ShipDate"", T1.""U_MG2S_Frais1"", T1.""U_MG2S_Frais2"", T1.""U_MG2S_Coef"", T1.""U_MG2S_CoefH"", T2.""U_MG2S_FraisHA"", T2.""U_MG2S_PrixHA"", T2.""U_MG2S_DeviseHA"", T1.""U_MG2S_Rate"" " & vbNewLine _
                           & "  FROM QUT1 T1 " & vbNewLine _
                           & "  INNER JOIN ""@MG2S_DVTC_LACHL"" T2 ON T2.""U_DocEntry"" = T1.""DocEntry"" AND T2.""U_BaseLineNum"" = T1.U_MG2S_DVTC_IDLAL " & vbNewLine _
                           & "  WHERE (T1.""DocEntry"" = :DocEntry or :DocEntry=0); " & vbNewLine _
                           & "END "
                    ' The statement runs directly on the ADO connection. A syntax or permission
                    ' error raises an exception that the Catch stores in LastError.
                    ADOcnSBO.Execute(pQuery)
                Else
                    ' T-SQL version with the same two branches. LINK_ACH rows get UseBaseUn 'N'
                    ' and a null unit of measure because link rows carry only U_NumPerMsr.
                    pQuery = "CREATE function [dbo].[MG2S_DVTC_vwAchatLiesDevis] (@DocEntry int)    " & vbNewLine _
                           & "returns table as return    " & vbNewLine _
                           & "Select cast(T1.ObjType as varchar(10)) ObjType, T1.LineNum DocLineNum, T1.VisOrder DocVisOrder, cast(T1.LineNum as varchar(30)) LineNum, T1.ItemCode , T1.Dscription, T1.docEntry,T1.LineType ,   " & vbNewLine _
                           & "T1.U_MG2S_Four, T1.U_MG2S_FourName , T1.U_MG2S_Four1, T1.U_MG2S_FourName1 , T1.U_MG2S_Four2, T1.U_MG2S_FourName2 , T1.U_MG2S_Four3, T1.U_MG2S_FourName3 , T1.U_MG2S_Four4, T1.U_MG2S_FourName4 ,    " & vbNewLine _
                           & "T1.U_MG2S_ShipCardCode1, T1.U_MG2S_ShipToCode1 , T1.U_MG2S_ShipCardCode2, T1.U_MG2S_ShipToCode2 , T1.U_MG2S_ShipCardCode3, T1.U_MG2S_ShipToCode3 , T1.U_MG2S_ShipCardCode4, T1.U_MG2S_ShipToCode4 ,     " & vbNewLine _
                           & "T1.U_MG2S_IDLine,T1.[WhsCode], T1.LineStatus, T1.usebaseUn, T1.[unitMsr], T1.NumPerMsr,   " & vbNewLine _
                           & "T1.[Quantity],T1.[Quantity] SalQty,T1.ShipDate,   " & vbNewLine _
                           & "T1.U_MG2S_Frais1 ,T1.U_MG2S_Frais2 ,T1.U_MG2S_Coef  ,T1.U_MG2S_CoefH  ,T1.U_MG2S_FraisHA ,T1.U_MG2S_PrixHA , T1.U_MG2S_DeviseHA , T1.U_MG2S_Rate   " & vbNewLine _
                           & "from QUT1 T1    " & vbNewLine _
                           & "left Join [@MG2S_DVTC_LACHL] T2 on T2.U_DocEntry = T1.DocEntry  and T2.U_BaseLineNum = T1.U_MG2S_DVTC_IDLAL   " & vbNewLine _
                           & "where (T1.DocEntry =@DocEntry or @DocEntry = 0) and T2.Code is null   " & vbNewLine _
                           & "union all   " & vbNewLine _
                           & "Select 'LINK_ACH' ObjType , T1.LineNum DocLineNum, T1.VisOrder DocVisOrder, cast(T2.Code as varchar(30)) LineNum , T2.U_ItemCode , T2.U_Dscription, T1.docEntry,T1.LineType ,    " & vbNewLine _
                           & "T2.U_MG2S_Four, T2.U_MG2S_FourName , T2.U_MG2S_Four1, T2.U_MG2S_FourName1 , T2.U_MG2S_Four2, T2.U_MG2S_FourName2 , T2.U_MG2S_Four3, T2.U_MG2S_FourName3 , T2.U_MG2S_Four4, T2.U_MG2S_FourName4 ,    " & vbNewLine _
                           & "T2.U_MG2S_ShipCardCode1, T2.U_MG2S_ShipToCode1 , T2.U_MG2S_ShipCardCode2, T2.U_MG2S_ShipToCode2 , T2.U_MG2S_ShipCardCode3, T2.U_MG2S_ShipToCode3 , T2.U_MG2S_ShipCardCode4, T2.U_MG2S_ShipToCode4 ,     " & vbNewLine _
                           & "T2.U_MG2S_IDLine,T1.[WhsCode],T1.LineStatus, 'N' usebaseUn, cast(Null as nvarchar(20)) unitMsr, T2.U_NumPerMsr,   " & vbNewLine _
                           & "T2.[U_Quantity],T1.[Quantity] SalQty,T1.ShipDate,   " & vbNewLine _
                           & "T1.U_MG2S_Frais1 ,T1.U_MG2S_Frais2 ,T1.U_MG2S_Coef  ,T1.U_MG2S_CoefH  ,T2.U_MG2S_FraisHA ,T2.U_MG2S_PrixHA , T2.U_MG2S_DeviseHA , T1.U_MG2S_Rate   " & vbNewLine _
                           & "from QUT1 T1    " & vbNewLine _
                           & "inner Join [@MG2S_DVTC_LACHL] T2 on T2.U_DocEntry = T1.DocEntry  and T2.U_BaseLineNum = T1.U_MG2S_DVTC_IDLAL   " & vbNewLine _
                           & "where (T1.DocEntry =@DocEntry or @DocEntry = 0) "
                    ADOcnSBO.Execute(pQuery)
                End If
            End If

            'Appairage des lignes de commandes (Prix/frais repris sur le lien avec les achats, qte vendue repris sur la ligne de commande client)
            If MG2S_SBOClass.SBOTools.SQL_ObjectExist("MG2S_DVTC_vwAchatLiesCommande") = False Then
                ' Same pairing for sales orders. Each RDR1 line is joined to its base quotation
                ' line only when BaseType is '23', and that quotation line's link rows then
                ' replace the order line. BaseSalQty is the quoted quantity and SalQty the ordered
                ' one, so ordering 8 of a quoted 10 shows 10 and 8. Order lines with no quotation
                ' base, or whose base line has no link rows, appear as themselves through the left
                ' joins.
                Dim pQuery As String
                If isB1HVersion Then
                    pQuery = "CREATE function ""MG2S_DVTC_vwAchatLiesCommande"" (DocEntry int) " & vbNewLine _
                           & "returns table (""ObjType"" varchar(10) , " & vbNewLine _
                           & " ""DocLineNum"" int, " & vbNewLine _
                           & " ""DocVisOrder"" int,  " & vbNewLine _
                           & " ""LineNum"" varchar(30)," & vbNewLine _
                           & " ""ItemCode"" nvarchar(100) ," & vbNewLine _
                           & " ""Dscription"" nvarchar(250)," & vbNewLine _
                           & " ""DocEntry"" int ," & vbNewLine _
                           & " ""LineType"" nvarchar(10)," & vbNewLine _
                           & " ""U_MG2S_Four"" nvarchar(20)," & vbNewLine _
                           & " ""U_MG2S_FourName"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_Four1"" nvarchar(20)," & vbNewLine _
                           & " ""U_MG2S_FourName1"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_Four2"" nvarchar(20)," & vbNewLine _
                           & " ""U_MG2S_FourName2"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_Four3"" nvarchar(20)," & vbNewLine _
                           & " ""U_MG2S_FourName3"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_Four4"" nvarchar(20)," & vbNewLine _
                           & " ""U_MG2S_FourName4"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_ShipCardCode1"" nvarchar(20), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode1"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode2"" nvarchar(20), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode2"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode3"" nvarchar(20), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode3"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_ShipCardCode4"" nvarchar(20), " & vbNewLine _
                           & " ""U_MG2S_ShipToCode4"" nvarchar(100), " & vbNewLine _
                           & " ""U_MG2S_IDLine"" nvarchar(100)," & vbNewLine _
                           & " ""WhsCode"" nvarchar(100)," & vbNewLine _
                           & " ""LineStatus"" nvarchar(10)," & vbNewLine _
                           & " ""UseBaseUn"" Char(1)," & vbNewLine _
                           & " ""unitMsr"" nvarchar(100)," & vbNewLine _
                           & " ""NumPerMsr"" Numeric(19,6)," & vbNewLine _
                           & " ""Quantity"" Numeric(19,6)," & vbNewLine _
                           & " ""BaseSalQty"" Numeric(19,6)," & vbNewLine _
                           & " ""SalQty"" Numeric(19,6)," & vbNewLine _
                           & " ""ShipDate"" timestamp, " & vbNewLine _
                           & " ""U_MG2S_Frais1"" Numeric(19,6), " & vbNewLine _
                           & " ""U_MG2S_Frais2"" Numeric(19,6) ," & vbNewLine _
                           & " ""U_MG2S_Coef"" Numeric(19,6) ," & vbNewLine _
                           & " ""U_MG2S_CoefH"" Numeric(19,6) ," & vbNewLine _
                           & " ""U_MG2S_FraisHA"" Numeric(19,6) ," & vbNewLine _
                           & " ""U_MG2S_PrixHA"" Numeric(19,6)," & vbNewLine _
                           & " ""U_MG2S_DeviseHA"" nvarchar(100)," & vbNewLine _
                           & " ""U_MG2S_Rate"" Numeric(19,6)" & vbNewLine _
                           & " )" & vbNewLine _
                           & "LANGUAGE SQLSCRIPT " & vbNewLine _
                           & "SQL SECURITY INVOKER AS " & vbNewLine _
                           & "BEGIN" & vbNewLine _
                           & "	RETURN " & vbNewLine _
                           & " 	SELECT CAST(T0.""ObjType"" AS varchar(10)) AS ""ObjType"", T0.""LineNum"" AS ""DocLineNum"", T0.""VisOrder"" AS ""DocVisOrder"", CAST(T0.""LineNum"" AS varchar(30)) AS ""LineNum"", T0.""ItemCode"", T0.""Dscription"", T0.""DocEntry"", T0.""LineType"",  " & vbNewLine _
                           & " T0.""U_MG2S_Four"", T0.""U_MG2S_FourName"", T0.""U_MG2S_Four1"", T0.""U_MG2S_FourName1"", T0.""U_MG2S_Four2"", T0.""U_MG2S_FourName2"", T0.""U_MG2S_Four3"", T0.""U_MG2S_FourName3"", T0.""U_MG2S_Four4"", T0.""U_MG2S_FourName4""," & vbNewLine _
                           & "  T0.""U_MG2S_ShipCardCode1"", T0.""U_MG2S_ShipToCode1"" , T0.""U_MG2S_ShipCardCode2"", T0.""U_MG2S_ShipToCode2"" , T0.""U_MG2S_ShipCardCode3"", T0.""U_MG2S_ShipToCode3"" , T0.""U_MG2S_ShipCardCode4"", T0.""U_MG2S_ShipToCode4"" ,     " & vbNewLine _
                           & "  T0.""U_MG2S_IDLine"", T0.""WhsCode"", T0.""LineStatus"", T0.""UseBaseUn"", T0.""unitMsr"", T0.""NumPerMsr"", T0.""Quantity"", T1.""Quantity"" AS ""BaseSalQty"", T0.""Quantity"" AS ""SalQty"", T0.""ShipDate"", T0.""U_MG2S_Frais1"", T0.""U_MG2S_Frais2"", T0.""U_MG2S_Coef"", T0.""U_MG2S_CoefH"", T0.""U_MG2S_FraisHA"", T0.""U_MG2S_PrixHA"", T0.""U_MG2S_DeviseHA"", T0.""U_MG2S_Rate"" " & vbNewLine _
                           & " 	FROM RDR1 T0 " & vbNewLine _
                           & " 	LEFT OUTER JOIN QUT1 T1 ON T1.""DocEntry"" = T0.""BaseEntry"" AND T1.""LineNum"" = T0.""BaseLine"" AND T0.""BaseType"" = '23' " & vbNewLine _
                           & " 	LEFT OUTER JOIN ""@MG2S_DVTC_LACHL"" T2 ON T2.""U_DocEntry"" = T1.""DocEntry"" AND T2.""U_BaseLineNum"" = T1.U_MG2S_DVTC_IDLAL " & vbNewLine _
                           & " 	WHERE (T0.""DocEntry"" = :DocEntry or :DocEntry=0)  AND T2.""Code"" IS NULL " & vbNewLine _
                           & " 	UNION ALL " & vbNewLine _
                           & " 	SELECT 'LINK_ACH' AS ""ObjType"", T0.""LineNum"" AS ""DocLineNum"", T0.""VisOrder"" AS ""DocVisOrder"", CAST(T2.""Code"" AS varchar(30)) AS ""LineNum"", T2.""U_ItemCode"", T2.""U_Dscription"", T0.""DocEntry"", T0.""LineType"", T2.""U_MG2S_Four"", T2.""U_MG2S_FourName"", T2.""U_MG2S_Four1"", T2.""U_MG2S_FourName1"", T2.""U_MG2S_Four2"", T2.""U_MG2S_FourName2"", T2.""U_MG2S_Four3"", T2.""U_MG2S_FourName3""," & vbNewLine _
                           & " 	T2.""U_MG2S_Four4"", T2.""U_MG2S_FourName4"", " & vbNewLine _
                           & "  T2.""U_MG2S_ShipCardCode1"", T2.""U_MG2S_ShipToCode1"" , T2.""U_MG2S_ShipCardCode2"", T2.""U_MG2S_ShipToCode2"" , T2.""U_MG2S_ShipCardCode3"", T2.""U_MG2S_ShipToCode3"" , T2.""U_MG2S_ShipCardCode4"", T2.""U_MG2S_ShipToCode4"" ,     " & vbNewLine _
                           & "  T2.""U_MG2S_IDLine"", T0.""WhsCode"", T0.""LineStatus"", 'N' AS ""usebaseUn"", CAST(NULL AS nvarchar(20)) AS ""unitMsr"", T2.""U_NumPerMsr"", T2.""U_Quantity"", T1.""Quantity"" AS ""BaseSalQty"", T0.""Quantity"" AS ""SalQty"", T0.""ShipDate"", T0.""U_MG2S_Frais1"", T0.""U_MG2S_Frais2"", T0.""U_MG2S_Coef"", T0.""U_MG2S_CoefH"", T2.""U_MG2S_FraisHA"", T2.""U_MG2S_PrixHA"", T2.""U_MG2S_DeviseHA"", T0.""U_MG2S_Rate"" " & vbNewLine _
                           & " 	FROM RDR1 T0 " & vbNewLine _
                           & " 	INNER JOIN QUT1 T1 ON T1.""DocEntry"" = T0.""BaseEntry"" AND T1.""LineNum"" = T0.""BaseLine"" AND T0.""BaseType"" = '23' " & vbNewLine _
                           & " 	INNER JOIN ""@MG2S_DVTC_LACHL"" T2 ON T2.""U_DocEntry"" = T1.""DocEntry"" AND T2.""U_BaseLineNum"" = T1.U_MG2S_DVTC_IDLAL " & vbNewLine _
                           & " 	WHERE (T0.""DocEntry"" = :DocEntry or :DocEntry=0) ;" & vbNewLine _
                           & " END "
                    ' Executed like the quotation view; an error leaves MG2S_DVTC_vwAchatLiesDevis
                    ' already created.
                    ADOcnSBO.Execute(pQuery)
                Else
                    ' T-SQL equivalent of the order pairing, with @DocEntry = 0 returning the
                    ' lines of every order.
                    pQuery = "CREATE function [dbo].[MG2S_DVTC_vwAchatLiesCommande] (@DocEntry int)    " & vbNewLine _
                           & "returns table as return    " & vbNewLine _
                           & "Select cast(T0.ObjType as varchar(10)) ObjType, T0.LineNum DocLineNum,  T0.""VisOrder"" AS ""DocVisOrder"", cast(T0.LineNum as varchar(30)) LineNum, T0.ItemCode , T0.Dscription, T0.docEntry,T0.LineType ,   " & vbNewLine _
                           & "T0.U_MG2S_Four, T0.U_MG2S_FourName , T0.U_MG2S_Four1, T0.U_MG2S_FourName1 , T0.U_MG2S_Four2, T0.U_MG2S_FourName2 , T0.U_MG2S_Four3, T0.U_MG2S_FourName3 , T0.U_MG2S_Four4, T0.U_MG2S_FourName4 ,    " & vbNewLine _
                           & "T0.U_MG2S_ShipCardCode1, T0.U_MG2S_ShipToCode1 , T0.U_MG2S_ShipCardCode2, T0.U_MG2S_ShipToCode2 , T0.U_MG2S_ShipCardCode3, T0.U_MG2S_ShipToCode3 , T0.U_MG2S_ShipCardCode4, T0.U_MG2S_ShipToCode4 ,     " & vbNewLine _
                           & "T0.U_MG2S_IDLine,T0.[WhsCode], T0.LineStatus, T0.usebaseUn, T0.[unitMsr], T0.NumPerMsr,   " & vbNewLine _
                           & "T0.[Quantity],T1.Quantity BaseSalQty, T0.[Quantity] SalQty,T0.ShipDate,   " & vbNewLine _
                           & "T0.U_MG2S_Frais1 ,T0.U_MG2S_Frais2 ,T0.U_MG2S_Coef  ,T0.U_MG2S_CoefH  ,T0.U_MG2S_FraisHA ,T0.U_MG2S_PrixHA , T0.U_MG2S_DeviseHA , T0.U_MG2S_Rate   " & vbNewLine _
                           & "from RDR1 T0" & vbNewLine _
                           & "Left Join QUT1 T1 on T1.DocEntry = T0.BaseEntry and T1.LineNum = T0.BaseLine and T0.BaseType = '23'" & vbNewLine _
                           & "left Join [@MG2S_DVTC_LACHL] T2 on T2.U_DocEntry = T1.DocEntry  and T2.U_BaseLineNum = T1.U_MG2S_DVTC_IDLAL   " & vbNewLine _
                           & "where (T0.DocEntry =@DocEntry or @DocEntry = 0) and T2.Code is null   " & vbNewLine _
                           & "union all   " & vbNewLine _
                           & "Select 'LINK_ACH' ObjType , T0.LineNum DocLineNum, T0.""VisOrder"" AS ""DocVisOrder"", cast(T2.Code as varchar(30)) LineNum , T2.U_ItemCode , T2.U_Dscription, T0.docEntry,T0.LineType ,    " & vbNewLine _
                           & "T2.U_MG2S_Four, T2.U_MG2S_FourName , T2.U_MG2S_Four1, T2.U_MG2S_FourName1 , T2.U_MG2S_Four2, T2.U_MG2S_FourName2 , T2.U_MG2S_Four3, T2.U_MG2S_FourName3 , T2.U_MG2S_Four4, T2.U_MG2S_FourName4 ,    " & vbNewLine _
                           & "T2.U_MG2S_ShipCardCode1, T2.U_MG2S_ShipToCode1 , T2.U_MG2S_ShipCardCode2, T2.U_MG2S_ShipToCode2 , T2.U_MG2S_ShipCardCode3, T2.U_MG2S_ShipToCode3 , T2.U_MG2S_ShipCardCode4, T2.U_MG2S_ShipToCode4 ,     " & vbNewLine _
                           & "T2.U_MG2S_IDLine,T0.[WhsCode],T0.LineStatus, 'N' usebaseUn, cast(Null as nvarchar(20)) unitMsr, T2.U_NumPerMsr,   " & vbNewLine _
                           & "T2.[U_Quantity],T1.Quantity BaseSalQty,T0.[Quantity] SalQty,T0.ShipDate,   " & vbNewLine _
                           & "T0.U_MG2S_Frais1 ,T0.U_MG2S_Frais2 ,T0.U_MG2S_Coef  ,T0.U_MG2S_CoefH  ,T2.U_MG2S_FraisHA ,T2.U_MG2S_PrixHA , T2.U_MG2S_DeviseHA , T0.U_MG2S_Rate   " & vbNewLine _
                           & "from RDR1 T0" & vbNewLine _
                           & "inner Join QUT1 T1 on T1.DocEntry = T0.BaseEntry and T1.LineNum = T0.BaseLine and T0.BaseType = '23'" & vbNewLine _
                           & "inner Join [@MG2S_DVTC_LACHL] T2 on T2.U_DocEntry = T1.DocEntry  and T2.U_BaseLineNum = T1.U_MG2S_DVTC_IDLAL   " & vbNewLine _
                           & "where  (T0.DocEntry =@DocEntry or @DocEntry = 0)  "
                    ADOcnSBO.Execute(pQuery)
                End If
            End If

            'Récupération du prix Unitaire d'achats (prix unitaire sans prise en compte du coef, ni des frais unitaires)
            If MG2S_SBOClass.SBOTools.SQL_ObjectExist("MG2S_GetLinePrice") = False Then
                ' MG2S_GetLinePrice returns one row: the purchase cost per sold unit (GrossBuyPr)
                ' and a sale price (UnitPrice), for a quotation line (DocType 23) or an order line
                ' (DocType 17). Each purchase amount is converted to the main currency from OADM.
                ' The divisor is 1 when DeviseHA equals that currency, otherwise U_MG2S_Rate when
                ' nonzero, otherwise the ORTT rate for that currency on the document date. A null
                ' DeviseHA makes the comparison not true, so the amount is divided by 1.
                If isB1HVersion Then
                    ' For quotations, price and fees are weighted by each view row's quantity and
                    ' divided by SalQty (1 when SalQty is zero). Example in main currency: SalQty
                    ' 10 with link rows of 10 at 5 and 20 at 2 gives (50 + 40) / 10 = 9. With
                    ' FraisHA 0, Frais1 20, Frais2 10 and Quantity 10, GrossBuyPr = 9 + 2 + 1 =
                    ' 12, and Coef 1.5 gives UnitPrice (9 + 2) × 1.5 = 16.5. Frais2 counts only in
                    ' GrossBuyPr, and a null Coef yields UnitPrice 0. Orders take PrixHA and
                    ' FraisHA of their own RDR1 line, unweighted.
                    ADOcnSBO.Execute("CREATE function ""MG2S_GetLinePrice"" (DocType varchar(20), DocEntry varchar(20), LineNum integer)  " & vbNewLine _
                                     & "Returns Table (" & vbNewLine _
                                     & """GrossBuyPr"" Numeric(19,6), " & vbNewLine _
                                     & """UnitPrice"" Numeric(19,6))" & vbNewLine _
                                     & "LANGUAGE SQLSCRIPT " & vbNewLine _
                                     & "SQL SECURITY INVOKER AS  " & vbNewLine _
                                     & "SysCur varchar(20)  ; " & vbNewLine _
                                     & "Price numeric(19,6)   ; " & vbNewLine _
                                     & "GrossBuyPr numeric(19,6)  ; " & vbNewLine _
                                     & "UnitPriceAchat numeric (19,6 ) ;" & vbNewLine _
                                     & "UnitFraisAchat numeric (19,6 ) ;" & vbNewLine _
                                     & "BEGIN  " & vbNewLine _
                                     & "	Select ""MainCurncy"" into SysCur from OADM  ;" & vbNewLine _
                                     & "" & vbNewLine _
                                     & "	--Calcul des prix/frais unitaires d'achats pour la ligne de vente  " & vbNewLine _
                                     & "	IF DocType = 23  THEN" & vbNewLine _
                                     & "		Select  Sum(coalesce(""Quantity"",0) * coalesce(""U_MG2S_PrixHA"",0) / Case when SysCur<> T1.""U_MG2S_DeviseHA"" then CASE when coalesce(""U_MG2S_Rate"",0) <>0 then ""U_MG2S_Rate"" else T2.""Rate"" end else 1 end )/CASE when coalesce(T1.""SalQty"",0) <>0 then T1.""SalQty"" else 1  end, " & vbNewLine _
                                     & "		Sum(coalesce(""Quantity"",0) *  coalesce(""U_MG2S_FraisHA"",0) / Case when SysCur<> T1.""U_MG2S_DeviseHA"" then CASE when coalesce(""U_MG2S_Rate"",0) <>0 then ""U_MG2S_Rate"" else T2.""Rate"" end else 1 end )/CASE when coalesce(T1.""SalQty"",0) <>0 then T1.""SalQty"" else 1  end " & vbNewLine _
                                     & "		into UnitPriceAchat, UnitFraisAchat" & vbNewLine _
                                     & "		from ""MG2S_DVTC_vwAchatLiesDevis""(:DocEntry) T1 " & vbNewLine _
                                     & "		INNER JOIN OQUT T0 on T1.""DocEntry""= T0.""DocEntry"" " & vbNewLine _
                                     & "		left join ORTT T2 on T2.""RateDate"" =T0.""DocDate"" and T2.""Currency"" =T1.""U_MG2S_DeviseHA"" where T0.""DocEntry""=DocEntry and T1.""DocLineNum""=LineNum   group by CASE when coalesce(T1.""SalQty"",0) <>0 then T1.""SalQty"" else 1  end ;" & vbNewLine _
                                     & "" & vbNewLine _
                                     & "		Select  ((coalesce(UnitPriceAchat,0)+coalesce(UnitFraisAchat,0) ))+ (coalesce(""U_MG2S_Frais1"",0)/""Quantity"") + (coalesce(""U_MG2S_Frais2"",0)/""Quantity""),   (((coalesce(UnitPriceAchat,0)+coalesce(UnitFraisAchat,0) ) )+ (coalesce(""U_MG2S_Frais1"",0)/""Quantity"")) * coalesce(""U_MG2S_Coef"",0) " & vbNewLine _
                                     & "		into GrossBuyPr  , Price" & vbNewLine _
                                     & "		from QUT1 T1 where T1.""DocEntry""=DocEntry and T1.""LineNum""=LineNum  ; " & vbNewLine _
                                     & "	END IF;" & vbNewLine _
                                     & "	IF DocType =17  THEN" & vbNewLine _
                                     & "		Select  coalesce(""U_MG2S_PrixHA"",0) / Case when SysCur<> T1.""U_MG2S_DeviseHA"" then CASE when coalesce(""U_MG2S_Rate"",0) <>0 then ""U_MG2S_Rate"" else T2.""Rate"" end else 1 end , " & vbNewLine _
                                     & "		coalesce(""U_MG2S_FraisHA"",0) / Case when SysCur<> T1.""U_MG2S_DeviseHA"" then CASE when coalesce(""U_MG2S_Rate"",0) <>0 then ""U_MG2S_Rate"" else T2.""Rate"" end else 1 end  " & vbNewLine _
                                     & "		into UnitPriceAchat, UnitFraisAchat" & vbNewLine _
                                     & "		from ORDR T0 Inner Join RDR1 T1 on T1.""DocEntry"" = T0.""DocEntry""  left join ORTT T2 on T2.""RateDate"" =T0.""DocDate"" and T2.""Currency"" =T1.""U_MG2S_DeviseHA"" where T0.""DocEntry""=DocEntry and T1.""LineNum""=LineNum   ;" & vbNewLine _
                                     & "" & vbNewLine _
                                     & "		Select  ((coalesce(UnitPriceAchat,0)+coalesce(UnitFraisAchat,0) ))+ (coalesce(""U_MG2S_Frais1"",0)/""Quantity"") + (coalesce(""U_MG2S_Frais2"",0)/""Quantity""), (((coalesce(UnitPriceAchat,0)+coalesce(UnitFraisAchat,0) ))+ (coalesce(""U_MG2S_Frais1"",0)/""Quantity"")) * coalesce(""U_MG2S_Coef"",0)" & vbNewLine _
                                     & "		into GrossBuyPr , Price" & vbNewLine _
                                     & "		from RDR1 T1 " & vbNewLine _
                                     & "		where T1.""DocEntry""=DocEntry and T1.""LineNum""=LineNum   ;" & vbNewLine _
                                     & "	END IF;" & vbNewLine _
                                     & "	RETURN SELECT GrossBuyPr as ""GrossBuyPr"" , Price as ""UnitPrice"" FROM DUMMY;		" & vbNewLine _
                                     & "End")
                Else
                    ' T-SQL version with the same arithmetic, returning a table variable filled by
                    ' one Insert. In both versions, when no view row matches, the purchase
                    ' variables stay null and coalesce counts them as 0. Any DocType other than 23
                    ' or 17 returns a row of nulls.
                    ADOcnSBO.Execute("CREATE function [MG2S_GetLinePrice] (@DocType varchar(20), @DocEntry varchar(20), @LineNum integer)  " & vbNewLine _
                                    & "Returns @Table Table (" & vbNewLine _
                                    & "GrossBuyPr Numeric(19,6), " & vbNewLine _
                                    & "UnitPrice Numeric(19,6))" & vbNewLine _
                                    & "Begin  " & vbNewLine _
                                    & "	Declare @SysCur varchar(20)  " & vbNewLine _
                                    & "	Declare @Price numeric(19,6)  " & vbNewLine _
                                    & "	Declare @GrossBuyPr numeric(19,6)  " & vbNewLine _
                                    & "	Select @SysCur=MainCurncy from OADM  " & vbNewLine _
                                    & "" & vbNewLine _
                                    & "	--Calcul des prix/frais unitaires d'achats pour la ligne de vente  " & vbNewLine _
                                    & "	Declare @UnitPriceAchat as numeric (19,6 ) " & vbNewLine _
                                    & "	Declare @UnitFraisAchat as numeric (19,6 ) " & vbNewLine _
                                    & "	IF @DocType =23  " & vbNewLine _
                                    & "		Select  @UnitPriceAchat = Sum(coalesce(Quantity,0) * coalesce(U_MG2S_PrixHA,0) / Case when @SysCur<> T1.U_MG2S_DeviseHA then CASE when coalesce(U_MG2S_Rate,0) <>0 then U_MG2S_Rate else T2.Rate  end else 1 end )/CASE when coalesce(T1.SalQty,0) <>0 then T1.SalQty else 1  end, " & vbNewLine _
                                    & "		@UnitFraisAchat = Sum(coalesce(Quantity,0) *  coalesce(U_MG2S_FraisHA,0) / Case when @SysCur<> T1.U_MG2S_DeviseHA then CASE when coalesce(U_MG2S_Rate,0) <>0 then U_MG2S_Rate else T2.Rate  end else 1 end )/CASE when coalesce(T1.SalQty,0) <>0 then T1.SalQty else 1  end " & vbNewLine _
                                    & "		from MG2S_DVTC_vwAchatLiesDevis(@DocEntry) T1 " & vbNewLine _
                                    & "		INNER JOIN OQUT T0 on T1.docEntry= T0.DocEntry " & vbNewLine _
                                    & "		left join ORTT T2 on T2.RateDate =T0.DocDate and T2.Currency =T1.U_MG2S_DeviseHA where T0.DocEntry=@DocEntry and T1.DocLineNum=@LineNum   group by CASE when coalesce(T1.SalQty,0) <>0 then T1.SalQty else 1  end " & vbNewLine _
                                    & "	IF @DocType =17  " & vbNewLine _
                                    & "		Select  @UnitPriceAchat = coalesce(U_MG2S_PrixHA,0) / Case when @SysCur<> T1.U_MG2S_DeviseHA then CASE when coalesce(U_MG2S_Rate,0) <>0 then U_MG2S_Rate else T2.Rate  end else 1 end , " & vbNewLine _
                                    & "		@UnitFraisAchat = coalesce(U_MG2S_FraisHA,0) / Case when @SysCur<> T1.U_MG2S_DeviseHA then CASE when coalesce(U_MG2S_Rate,0) <>0 then U_MG2S_Rate else T2.Rate  end else 1 end  " & vbNewLine _
                                    & "		from ORDR T0 Inner Join RDR1 T1 on T1.DocEntry = T0.DocEntry  left join ORTT T2 on T2.RateDate =T0.DocDate and T2.Currency =T1.U_MG2S_DeviseHA where T0.DocEntry=@DocEntry and T1.LineNum=@LineNum   " & vbNewLine _
                                    & "" & vbNewLine _
                                    & "	--on va calculer le prix a retourner  " & vbNewLine _
                                    & "	--Pour les commandes  " & vbNewLine _
                                    & "	IF @DocType =17 Select @GrossBuyPr  = ((coalesce(@UnitPriceAchat,0)+coalesce(@UnitFraisAchat,0) ))+ (coalesce(U_MG2S_Frais1,0)/Quantity) + (coalesce(U_MG2S_Frais2,0)/Quantity), @Price= (((coalesce(@UnitPriceAchat,0)+coalesce(@UnitFraisAchat,0) ))+ (coalesce(U_MG2S_Frais1,0)/Quantity)) * coalesce(U_MG2S_Coef,0) from RDR1 T1 where T1.DocEntry=@DocEntry and T1.LineNum=@LineNum   " & vbNewLine _
                                    & "	--Pour les devis  " & vbNewLine _
                                    & "	IF @DocType =23 Select @GrossBuyPr  = ((coalesce(@UnitPriceAchat,0)+coalesce(@UnitFraisAchat,0) ))+ (coalesce(U_MG2S_Frais1,0)/Quantity) + (coalesce(U_MG2S_Frais2,0)/Quantity), @Price=  (((coalesce(@UnitPriceAchat,0)+coalesce(@UnitFraisAchat,0) ) )+ (coalesce(U_MG2S_Frais1,0)/Quantity)) * coalesce(U_MG2S_Coef,0) from QUT1 T1 where T1.DocEntry=@DocEntry and T1.LineNum=@LineNum   " & vbNewLine _
                                    & "	Insert Into @Table (GrossBuyPr, UnitPrice) values (@GrossBuyPr , @Price)" & vbNewLine _
                                    & "	return " & vbNewLine _
                                    & "End")
                End If
            End If

            'Mise à jour de l'IdLine de la table de lien des demandes d'AO
            If MG2S_SBOClass.SBOTools.SQL_ObjectExist("MG2S_spUpdateLineIDAO", MG2S_SBOClass.SBOTools.Sql_Object_Type.Procedure) = False Then
                ' MG2S_spUpdateLineIDAO repoints line-ID registrations made while a purchase
                ' quotation (object 540000006) was still a draft. A line may have no registration
                ' under its real DocEntry but one under 'draft-' plus the draftKey. For each such
                ' line, that registration's U_DocEntry is set to the DocEntry, so draftKey 15 and
                ' DocEntry 230 turn 'draft-15' into '230'.
                If isB1HVersion Then
                    ' SQLScript performs it as one set-based UPDATE with WHERE Code IN (...).
                    ' Lines without a draft registration contribute null codes, which match
                    ' nothing.
                    ADOcnSBO.Execute("CREATE PROCEDURE ""MG2S_spUpdateLineIDAO"" (objecttype varchar(20), DocEntry varchar(20)) " & vbNewLine _
                                    & "AS" & vbNewLine _
                                    & "BEGIN " & vbNewLine _
                                    & "	if objecttype='540000006' then " & vbNewLine _
                                    & "		UPDATE ""@MG2S_LINEID_HA"" SET ""U_DocEntry"" = :DocEntry WHERE ""Code"" in (" & vbNewLine _
                                    & "		SELECT T4.""Code"" AS ""DraftCode"" FROM OPQT T0 " & vbNewLine _
                                    & "		INNER JOIN PQT1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" " & vbNewLine _
                                    & "		LEFT OUTER JOIN ""@MG2S_LINEID_HA"" T2 ON T1.""U_MG2S_IDLine"" = T2.""U_MG2S_LineID"" AND T2.""U_DocEntry"" = CAST(T1.""DocEntry"" AS varchar(20)) AND T2.""U_DocType"" = T1.""ObjType"" AND T2.""U_ItemCode"" = T1.""ItemCode"" " & vbNewLine _
                                    & "		LEFT OUTER JOIN ""@MG2S_LINEID_HA"" T4 ON T1.""U_MG2S_IDLine"" = T4.""U_MG2S_LineID"" AND T4.""U_DocEntry"" = 'draft-' || CAST(T0.""draftKey"" AS varchar(20)) AND T4.""U_DocType"" = T1.""ObjType"" AND T4.""U_ItemCode"" = T1.""ItemCode"" " & vbNewLine _
                                    & "		WHERE T0.""DocEntry"" = :DocEntry AND T2.""Code"" IS NULL);" & vbNewLine _
                                    & "	end if;" & vbNewLine _
                                    & "END")
                Else

                    ' The T-SQL version uses a cursor over the draft codes, updating one
                    ' registration per fetch until @@FETCH_STATUS is non-zero, then closing and
                    ' deallocating the cursor.
                    ADOcnSBO.Execute("Create procedure [MG2S_spUpdateLineIDAO] (@objecttype varchar(20), @DocEntry varchar(20)) " & vbNewLine _
                                    & "as " & vbNewLine _
                                    & "Begin " & vbNewLine _
                                    & "	Declare @DraftCode as varchar(20) " & vbNewLine _
                                    & "	if @objecttype='540000006'  " & vbNewLine _
                                    & "		Declare C CURSOR For Select T4.Code as 'DraftCode' " & vbNewLine _
                                    & "                 from OPQT T0  " & vbNewLine _
                                    & "                  Inner join PQT1 T1 on T1.DocEntry=T0.DocEntry   " & vbNewLine _
                                    & "                  left join [@MG2S_LINEID_HA] T2 on T1.U_MG2S_IDLine=T2.U_MG2S_LineID and T2.U_DocEntry=cast(T1.DocEntry  as Varchar(20)) and T2.U_DocType=T1.OBJType and T2.U_ItemCode=T1.ItemCode  " & vbNewLine _
                                    & "                  left join [@MG2S_LINEID_HA] T4 on T1.U_MG2S_IDLine=T4.U_MG2S_LineID and T4.U_DocEntry='draft-'+cast(T0.draftKey  as Varchar(20)) and T4.U_DocType=T1.ObjType and T4.U_ItemCode=T1.ItemCode  " & vbNewLine _
                                    & "                  Where T0.DocEntry=@DocEntry and T2.Code is null " & vbNewLine _
                                    & "        open c " & vbNewLine _
                                    & "        Fetch next from C into @DraftCode " & vbNewLine _
                                    & "         " & vbNewLine _
                                    & "        while @@FETCH_STATUS=0 " & vbNewLine _
                                    & "		begin " & vbNewLine _
                                    & "			Update [@MG2S_LINEID_HA] set U_DocEntry = @DocEntry where Code =@DraftCode  " & vbNewLine _
                                    & "			Fetch next from C into @DraftCode " & vbNewLine _
                                    & "		end " & vbNewLine _
                                    & "		close c " & vbNewLine _
                                    & "		deallocate c " & vbNewLine _
                                    & "End")
                End If
            End If

            ' Reached only when every missing object was created without an exception.
            Return True
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            LastStackTrace = ex.StackTrace

            Return False
        End Try
    End Function

    Public Shared Function GetNewLineId(ByVal DocType As String, ByVal DocEntry As String, ByVal ItemCode As String) As String
        Dim StartedTransac As Boolean = False

        ' StartedTransac records ownership, so only a transaction opened here is committed or
        ' rolled back here.
        If Not MG2S_SBOClass.SBOTools.InTransaction Then
            StartedTransac = True
            MG2S_SBOClass.SBOTools.StartTransaction()
        End If

        ' Static locals keep their totals across all calls in the process. TotalTicks adds the
        ' chrono's ValueSeconds after the query, and Iterations adds it again after the insert.
        Static TotalTicks As Double = 0
        Static Iterations As Double = 0

        Try
            Dim tmpchrono As MG2S_ClassLib.clsChrono
            ' One recordset serves the query. Only rows whose U_MG2S_LineID is numeric are
            ' considered when taking the maxima.
            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            tmpchrono = New MG2S_ClassLib.clsChrono(True, True)
            If isB1HVersion Then
                ' On HANA, ltrim strips digits, signs, dots and spaces; a row counts as numeric
                ' when nothing is left. The query returns the highest line ID and the highest Code
                ' plus one.
                rs.DoQuery("SELECT MAX(CAST(""U_MG2S_LineID"" AS integer)), coalesce(MAX(CAST(""Code"" AS integer)), 0) + 1 FROM ""@MG2S_LINEID_HA"" WHERE length(ltrim(""U_MG2S_LineID"",' +-.0123456789')) = 0")
            Else
                ' ISNUMERIC plays the same role on SQL Server, with the same two result columns.
                rs.DoQuery("Select max(Cast(U_MG2S_LineID as integer)), coalesce(max(Cast(Code as integer)) ,0)+1 from  [@MG2S_LINEID_HA] where ISNUMERIC(U_MG2S_LineID)=1 ")
            End If
            Dim NewCode As Integer = 0
            Dim NewLId As Integer = 0
            ' Column 0 plus one becomes the new line ID, and column 1 the new Code. Example:
            ' highest line ID 41 and highest Code 57 give NewCode 42 and NewLId 58.
            If rs.EoF = False Then
                NewCode = (rs.Fields.Item(0).Value + 1)
                NewLId = rs.Fields.Item(1).Value
            End If

            TotalTicks += tmpchrono.ValueSeconds

            ' SetNewLineID takes Code before LineID. NewLId therefore fills Code and Name
            ' ('00000058'), and NewCode becomes the stored line ID ('0000000042').
            SetNewLineID(DocType, DocEntry, ItemCode, NewLId, NewCode)
            Iterations += tmpchrono.ValueSeconds

            ' Commits only when this call opened the transaction; a caller's transaction stays
            ' open for the caller to finish.
            If StartedTransac Then MG2S_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' Returns the same padded value that SetNewLineID stored, for example "0000000042".
            Return NewCode.ToString.PadLeft(10, "0")
        Catch ex As Exception
            ' Rolls back only a transaction opened here, and only if it is still open, then
            ' rethrows so the caller sees the failure.
            If StartedTransac AndAlso MG2S_SBOClass.SBOTools.InTransaction Then MG2S_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one registration row and returns LineID padded to ten digits. Code and Name both
    ''' receive Code padded to eight digits (58 becomes '00000058'). DocType and DocEntry have
    ''' single quotes doubled, and ItemCode passes through StrClean. There is no transaction
    ''' handling here; GetNewLineId provides it.
    ''' </summary>
    Public Shared Function SetNewLineID(ByVal DocType As String, ByVal DocEntry As String, ByVal ItemCode As String, ByVal Code As Integer, ByVal LineID As Integer) As String
        Try
            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("INSERT INTO ""@MG2S_LINEID_HA"" (""Code"", ""Name"", ""U_DocType"", ""U_DocEntry"", ""U_ItemCode"", ""U_MG2S_LineID"") " & _
                       "values('" & Code.ToString.PadLeft(8, "0") & "','" & Code.ToString.PadLeft(8, "0") & "', '" & _
                       Replace(DocType, "'", "''") & "','" & Replace(DocEntry, "'", "''") & "','" & MG2S_ClassLib.Objets.StrClean(ItemCode, False) & "','" & LineID.ToString.PadLeft(10, "0") & "' )")
            Return LineID.ToString.PadLeft(10, "0")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gives every item line of a document a registered line ID, starting from the DocNum and a
    ''' type code. 23 reads quotations, 17 sales orders, 22 purchase orders, and any other value
    ''' purchase quotations. Only lines with no registration for their own DocEntry, ObjType and
    ''' ItemCode are processed. Each gets a reused draft ID, an ID copied from its base line, or a
    ''' new one, and the chosen IDs are then written back to the lines or link rows.
    ''' </summary>
    Public Shared Sub CheckIdLines(ByVal pDocNum As Integer, ByVal pDocType As Integer)
        Dim ZeType As String
        Dim DocEntry As String
        Dim ItemCode As String
        Dim LineNum As String

        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim rs1 As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim tmpchrono As MG2S_ClassLib.clsChrono
        tmpchrono = New MG2S_ClassLib.clsChrono(True, True)

        ' Every query filters on DocType 'I' and DocNum. The left join to T2 with T2.Code null
        ' keeps only unregistered lines, so once their IDs are written, a second call on the same
        ' document finds nothing to do.
        Select Case pDocType
            ' Quotations are read through MG2S_DVTC_vwAchatLiesDevis, so link rows come back as
            ' ObjType 'LINK_ACH' next to plain lines. The function's DocEntry argument is looked
            ' up from DocNum with GetSelect before the query is built.
            Case 23
                rs.DoQuery("select T1.""DocEntry"",T1.""LineNum"", T1.""ObjType"", T1.""ItemCode"" , T1.""U_MG2S_IDLine""  from OQUT T0 Inner JOIN ""MG2S_DVTC_vwAchatLiesDevis"" (" & MG2S_SBOClass.SBOTools.GetSelect("SELECT ""DocEntry"" From OQUT where ""DocNum"" ='" & pDocNum.ToString & "' ") & ") T1 on T1.""DocEntry"" = T0.""DocEntry""" _
                            & "left join ""@MG2S_LINEID_HA"" T2 on T1.""U_MG2S_IDLine""=T2.""U_MG2S_LineID""  " _
                            & " and T2.""U_DocEntry""=cast(T1.""DocEntry""  as Varchar(20))  " _
                            & " and T2.""U_DocType""=T1.""ObjType"" and T2.""U_ItemCode""=T1.""ItemCode""  " _
                            & " Where T0.""DocType""='I' and  ""DocNum""='" & pDocNum.ToString & "' and T2.""Code"" is null ")
            ' Orders use the order view and also fetch BaseLineID. This is the line ID registered
            ' for the same IDLine under the base document's entry and type, which lets an order
            ' line inherit its quotation's ID.
            Case 17
                rs.DoQuery("select  T1.""DocEntry"",T1.""LineNum"", T1.""ObjType"", T1.""ItemCode"" , T1.""U_MG2S_IDLine"", T3.""U_MG2S_LineID"" ""BaseLineID"" from ORDR T0 " & _
                           " Inner JOIN ""MG2S_DVTC_vwAchatLiesCommande"" (" & MG2S_SBOClass.SBOTools.GetSelect("SELECT ""DocEntry"" From ORDR where ""DocNum"" ='" & pDocNum.ToString & "' ") & ") T1 on T1.""DocEntry"" = T0.""DocEntry""" & _
                           "left join ""@MG2S_LINEID_HA"" T2 on T1.""U_MG2S_IDLine""=T2.""U_MG2S_LineID""" & _
                           " and T2.""U_DocEntry""=cast(T1.""DocEntry""  as Varchar(20))" & _
                           " and T2.""U_DocType""=T1.""ObjType"" and T2.""U_ItemCode""=T1.""ItemCode""" & _
                           " left join RDR1 T4 on T4.""DocEntry"" = T0.""DocEntry"" and T4.""LineNum"" = T1.""LineNum"" and T1.""ObjType""='17'" & _
                           " left join ""@MG2S_LINEID_HA"" T3 on T4.""U_MG2S_IDLine""=T3.""U_MG2S_LineID""" & _
                           " and T3.""U_DocEntry""=cast(T4.""BaseEntry""  as Varchar(20))" & _
                           " and T3.""U_DocType""=cast(T4.""BaseType"" as varchar(20)) and T3.""U_ItemCode""=T4.""ItemCode""" & _
                           " Where T0.""DocType""='I' and  ""DocNum""='" & pDocNum.ToString & "' and T2.""Code"" is null ")
            ' Purchase orders fetch both BaseLineID from their base document and DraftCode, the
            ' registration recorded under 'draft-' plus the draftKey while the order was a draft.
            Case 22
                rs.DoQuery("Select T1.""DocEntry"",T1.""LineNum"", T1.""ObjType"", T1.""ItemCode"", T1.""U_MG2S_IDLine"", T3.""U_MG2S_LineID"" ""BaseLineID"",T4.""Code"" as ""DraftCode"" " & _
                           " from OPOR T0 Inner join POR1 T1 on T1.""DocEntry""=T0.""DocEntry"" " & _
                           " left join ""@MG2S_LINEID_HA"" T2 on T1.""U_MG2S_IDLine""=T2.""U_MG2S_LineID""" & _
                           " and T2.""U_DocEntry""=cast(T1.""DocEntry"" as Varchar(20))" & _
                           " and T2.""U_DocType""=T1.""ObjType"" and T2.""U_ItemCode""=T1.""ItemCode""" & _
                           " left join ""@MG2S_LINEID_HA"" T3 on T1.""U_MG2S_IDLine""=T3.""U_MG2S_LineID""" & _
                           " and T3.""U_DocEntry""=cast(T1.""BaseEntry"" as Varchar(20))" & _
                           " and T3.""U_DocType""=cast(T1.""BaseType"" as Varchar(20)) and T3.""U_ItemCode""=T1.""ItemCode""" & _
                           " left join ""@MG2S_LINEID_HA"" T4 on T1.""U_MG2S_IDLine""=T4.""U_MG2S_LineID"" and T4.""U_DocEntry""='draft-'" & IIf(isB1HVersion, "||", "+") & _
                           "cast(T0.""draftKey"" as Varchar(20)) and T4.""U_DocType""=T1.""ObjType"" and T4.""U_ItemCode""=T1.""ItemCode"" " & _
                           "Where T0.""DocType""='I' and ""DocNum""='" & pDocNum.ToString & "' and T2.""Code"" is null")
            ' Purchase quotations fetch only DraftCode, so their lines either reuse a draft
            ' registration or receive a new ID.
            Case Else
                rs.DoQuery("Select T1.""DocEntry"",T1.""LineNum"", T1.""ObjType"", T1.""ItemCode"", T1.""U_MG2S_IDLine"",T4.""Code"" as ""DraftCode""" & _
                           " from OPQT T0 Inner join PQT1 T1 on T1.""DocEntry""=T0.""DocEntry"" " & _
                           " left join ""@MG2S_LINEID_HA"" T2 on T1.""U_MG2S_IDLine""=T2.""U_MG2S_LineID""" & _
                           " and T2.""U_DocEntry""=cast(T1.""DocEntry""  as Varchar(20))" & _
                           " and T2.""U_DocType""=T1.""ObjType"" and T2.""U_ItemCode""=T1.""ItemCode""" & _
                           " left join ""@MG2S_LINEID_HA"" T4 on T1.""U_MG2S_IDLine""=T4.""U_MG2S_LineID"" and T4.""U_DocEntry""='draft-'" & _
                           IIf(isB1HVersion, "||", "+") & _
                           "cast(T0.""draftKey""  as Varchar(20)) and T4.""U_DocType""=T1.""ObjType"" and T4.""U_ItemCode""=T1.""ItemCode"" " & _
                           "Where T0.""DocType""='I' and ""DocNum""='" & pDocNum.ToString & "' and T2.""Code"" is null")
        End Select
        ' Tlines collects IDs keyed by document LineNum, and Tlines1 collects those of LINK_ACH
        ' rows keyed by link Code. Hashtable.Add throws on a repeated key, so a LineNum returned
        ' twice in one group stops the method before any write-back.
        Dim Tlines As New Hashtable
        Dim Tlines1 As New Hashtable
        Dim NewDocEntry As String
        If rs.EoF = False Then
            ' All rows belong to one document, so the first row's DocEntry serves every
            ' registration and update below.
            NewDocEntry = rs.Fields.Item("DocEntry").Value.ToString
            While rs.EoF = False
                ItemCode = rs.Fields.Item("ItemCode").Value.ToString
                LineNum = rs.Fields.Item("LineNum").Value.ToString
                ZeType = rs.Fields.Item("ObjType").Value.ToString
                ' The draft case is checked first. A registration made under the draft is
                ' repointed to the real DocEntry, and the line keeps its existing U_MG2S_IDLine,
                ' so no new ID is allocated.
                If ZeType = "540000006" OrElse ZeType = "22" Then
                    If rs.Fields.Item("DraftCode").Value.ToString <> "" Then
                        'Dans le cas du draft
                        DocEntry = rs.Fields.Item("DraftCode").Value.ToString
                        ' DocEntry briefly holds the draft registration's Code for the UPDATE. It
                        ' is then reused to carry the line ID that ends up in Tlines.
                        rs1.DoQuery("Update ""@MG2S_LINEID_HA"" Set ""U_DocEntry""='" & NewDocEntry & "' where ""Code"" ='" & DocEntry & "' ")
                        DocEntry = rs.Fields.Item("U_MG2S_IDLine").Value.ToString
                        GoTo EndNewCode
                    End If
                End If
                If ZeType = "17" OrElse ZeType = "22" Then
                    ' Inheritance case: when the base line's registration exists, a new row for
                    ' this document copies its line ID padded to ten digits. Its Code is computed
                    ' inside the INSERT as the highest numeric Code plus one and is not padded.
                    If rs.Fields.Item("BaseLineID").Value.ToString <> "" Then
                        DocEntry = rs.Fields.Item("BaseLineID").Value.ToString
                        rs1.DoQuery("Insert Into ""@MG2S_LINEID_HA"" (""Code"",""Name"",""U_DocType""," & _
                                    " ""U_DocEntry"",""U_ItemCode"", ""U_MG2S_LineID"")" & _
                                    " Select coalesce(max(Cast(""Code"" as integer)) ,0)+1, coalesce(max(Cast(""Code"" as integer)) ,0)+1," & _
                                    " '" & pDocType.ToString & "','" & _
                                    NewDocEntry.ToString & "','" & MG2S_ClassLib.Objets.StrClean(ItemCode, False) & "','" & _
                                    DocEntry.ToString.PadLeft(10, "0") & "' from  ""@MG2S_LINEID_HA""")
                        GoTo EndNewCode
                    End If
                End If
                ' Otherwise a new ID is allocated. GetNewLineId joins any transaction already
                ' open.
                DocEntry = GetNewLineId(ZeType, NewDocEntry, ItemCode)
EndNewCode:
                ' LINK_ACH rows are written back to @MG2S_DVTC_LACHL, and all other rows to the
                ' document's line table.
                If ZeType = "LINK_ACH" Then
                    Tlines1.Add(LineNum.ToString, DocEntry)
                Else
                    Tlines.Add(LineNum.ToString, DocEntry)
                End If
                rs.MoveNext()
            End While
            ' Runs one UPDATE per collected line, on the table matching pDocType. DocEntry and
            ' LineNum are embedded as numbers and the ID as a quoted string.
            For Each Line As String In Tlines.Keys
                'on affecte chaque ID trouvée à sa lignen
                Select Case pDocType
                    Case 23
                        rs.DoQuery("Update QUT1 set ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(Tlines.Item(Line), False) & "' where ""DocEntry""=" & NewDocEntry & " and ""LineNum""=" & Line.ToString)
                    Case 17
                        rs.DoQuery("Update RDR1 set ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(Tlines.Item(Line), False) & "' where ""DocEntry""=" & NewDocEntry & " and ""LineNum""=" & Line.ToString)
                    Case 22
                        rs.DoQuery("Update POR1 set ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(Tlines.Item(Line), False) & "' where ""DocEntry""=" & NewDocEntry & " and ""LineNum""=" & Line.ToString)
                    Case Else
                        rs.DoQuery("Update PQT1 set ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(Tlines.Item(Line), False) & "' where ""DocEntry""=" & NewDocEntry & " and ""LineNum""=" & Line.ToString)
                End Select
            Next
            ' Link rows are addressed by their Code, which the view exposed as LineNum.
            For Each Line As String In Tlines1.Keys
                'on affecte chaque ID trouvée à sa lignen
                rs.DoQuery("Update ""@MG2S_DVTC_LACHL"" set ""U_MG2S_IDLine""='" & MG2S_ClassLib.Objets.StrClean(Tlines1.Item(Line), False) & "' where ""Code""='" & MG2S_ClassLib.Objets.StrClean(Line.ToString, False) & "'")
            Next
        End If
    End Sub

    Public Shared Sub AddLink(ByVal IDVte As String, ByVal IDAch As String)
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT 1 FROM ""@MG2S_LINKS"" WHERE " & _
                    """U_LineID_Vte"" = '" & MG2S_ClassLib.Objets.StrClean(IDVte, False) & "' AND ""U_LineID_Ach"" = '" & MG2S_ClassLib.Objets.StrClean(IDAch, False) & "'")
        If rs.EoF Then
            ' The next Code is the highest numeric Code plus one, using the same digit test as
            ' GetNewLineId; a highest code of 12 gives '00000013'.
            rs.DoQuery("Select MAX(Cast(""Code"" as integer))+1 from  ""@MG2S_LINKS"" where " & _
                       IIf(isB1HVersion, "length(ltrim(""Code"",' +-.0123456789')) = 0", "isnumeric(code)=1"))
            'Si le lien n'existe pas, on l'ajoute dans la lignetable de LINKS
            If rs.EoF Then
                ' When that query returns no row, the fixed code '00000001' is used.
                rs.DoQuery("INSERT INTO ""@MG2S_LINKS"" (""Code"", ""Name"", ""U_LineID_Vte"", ""U_LineID_Ach"") " & _
                       "values ('00000001','00000001','" & Replace(IDVte, "'", "''") & _
                       "','" & Replace(IDAch, "'", "''") & "'")
            Else
                ' The new Code is padded to eight digits for both Code and Name, and the IDs have
                ' single quotes doubled.
                rs.DoQuery("INSERT INTO ""@MG2S_LINKS"" (""Code"", ""Name"", ""U_LineID_Vte"", ""U_LineID_Ach"") " & _
                           "values ('" & rs.Fields.Item(0).Value.ToString.PadLeft(8, "0") & "','" & _
                           rs.Fields.Item(0).Value.ToString.PadLeft(8, "0") & "','" & Replace(IDVte, "'", "''") & _
                           "','" & Replace(IDAch, "'", "''") & "')")
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a purchase order (object type 22) is successfully added or updated, re-registers its
    ''' line IDs through CheckIdLines. It then forwards the event, before and after actions alike,
    ''' to each wrapper in colSboForms whose FormUID matches.
    ''' </summary>
    Public Overrides Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            ' Only after-action events are handled, so the document already has its DocEntry and
            ' stored lines when CheckIdLines queries them.
            If Not BusinessObjectInfo.BeforeAction AndAlso BusinessObjectInfo.Type = "22" Then
                Select Case BusinessObjectInfo.EventType
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE
                        Dim xmlDoc As New Xml.XmlDocument
                        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' ObjectKey is an XML string. Each DocEntry node under DocumentParams is
                        ' turned into a DocNum, because CheckIdLines selects by DocNum.
                        xmlDoc.InnerXml = BusinessObjectInfo.ObjectKey
                        Dim xmlNodeDoc As Xml.XmlNode
                        For Each xmlNodeDoc In xmlDoc.SelectNodes("//DocumentParams//DocEntry")
                            rs.DoQuery("Select ""DocNum"" from OPOR where ""DocEntry""='" & Replace(xmlNodeDoc.InnerText, "'", "''") & "'")
                            If Not rs.EoF Then
                                CheckIdLines(rs.Fields.Item(0).Value, 22)
                            End If
                        Next
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                        ' An add is processed only when ActionSuccess is true; updates are handled
                        ' without that check.
                        If BusinessObjectInfo.ActionSuccess Then
                            Dim xmlDoc As New Xml.XmlDocument
                            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            xmlDoc.InnerXml = BusinessObjectInfo.ObjectKey
                            Dim xmlNodeDoc As Xml.XmlNode
                            For Each xmlNodeDoc In xmlDoc.SelectNodes("//DocumentParams//DocEntry")
                                rs.DoQuery("Select ""DocNum"" from OPOR where ""DocEntry""='" & Replace(xmlNodeDoc.InnerText, "'", "''") & "'")
                                If Not rs.EoF Then
                                    CheckIdLines(rs.Fields.Item(0).Value, BusinessObjectInfo.Type)
                                End If
                            Next
                        End If
                End Select
            End If
            Dim tmpsboform As clsSBOForms
            For Each tmpsboform In colSboForms
                If tmpsboform.FormUID = BusinessObjectInfo.FormUID Then
                    tmpsboform.Form_FormDataEvent(BusinessObjectInfo, BubbleEvent)
                End If
            Next

        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.SBOapp_FormDataEvent"
            LastStackTrace = ex.StackTrace
            Call ShowLastError()
        End Try
        ' ResetError runs after the Try block, so the error state is cleared even after
        ' ShowLastError has displayed it.
        ResetError()
    End Sub

    ''' <summary>
    ''' Item events first go to frmSelect.ItemEvents, then to each matching wrapper. Before-action
    ''' events reach Form_BeforeItemEvent, followed by an early exit, and after-action events reach
    ''' Form_ItemEvent. pBubbleEvent is passed by reference, so any handler can cancel the action.
    ''' </summary>
    Public Overrides Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Call ResetError()

        Try
            Dim Frm As clsSBOForms
            Call MG2S_SBOClass.frmSelect.ItemEvents(pFormUID, pEvent, pBubbleEvent)
            If pEvent.BeforeAction Then

                For Each Frm In colSboForms
                    If Frm.FormUID = pFormUID Then
                        Frm.Form_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
                    End If
                Next
                Exit Sub
            End If
            For Each Frm In colSboForms
                If Frm.FormUID = pFormUID Then
                    Frm.Form_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                End If
            Next
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.SBOapp_ItemEvent"
            LastStackTrace = ex.StackTrace
            Call ShowLastError()
        End Try
    End Sub

    ''' <summary>
    ''' Handles only after-action menu events and decides by the active form's TypeEx: 149 and 139
    ''' for the assistant and price refresh, 540000988 for price confirmation, and MG2S_SelLines
    ''' wrappers for new-item creation. A form opened here is loaded first and then added to
    ''' colSboForms, so later events reach it.
    ''' </summary>
    Public Overrides Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)
        Call ResetError()
        Try
            If pEvent.BeforeAction Then Exit Sub
            Dim evntForm As clsSBOForms = Nothing
            Dim ZeFormUID As String
            Dim ZeTypeEx As String
            ZeFormUID = sboforms.ActiveForm.UniqueID
            ZeTypeEx = sboforms.ActiveForm.TypeEx
            If ZeTypeEx = "149" OrElse ZeTypeEx = "139" Then
                If pEvent.MenuUID = Vte_ButtonName Then
                    evntForm = New ModuleAchat_frmAssistantAchat
                    evntForm.Form_Load(ZeFormUID)
                End If
                If pEvent.MenuUID = Vte_ActualisePrix Then
                    ' Price refresh requires OK mode, meaning no unsaved changes, because the
                    ' document is updated outside the form and then reloaded.
                    If sboforms.Item(ZeFormUID).Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        sboapp.MessageBox("Impossible de mettre à jour le document. Vous devez sauvegarder les modifications avant de lancer la mise à jour.")
                    Else
                        Dim NDoc As String
                        ' MessageBox returns 1 for the first button, "Oui", so only that choice
                        ' proceeds.
                        If sboapp.MessageBox("Cette fonction va recalculer les prix de revient et unitaire en fonction des zones utilisateur du document de vente." & vbNewLine _
                                             & "Confirmez-vous la mise à jour?", , "Oui", "Non") = 1 Then
                            ' The value of item "8" is passed to UpdateDocuments as DocNum. Form
                            ' type 149 selects quotations and 139 orders, and both the margin and
                            ' price updates are requested.
                            NDoc = sboforms.Item(ZeFormUID).Items.Item("8").Specific.String
                            If sboforms.Item(ZeFormUID).TypeEx = "149" Then
                                UpdateDocuments(SAPbobsCOM.BoObjectTypes.oQuotations, NDoc, True, True)
                            Else
                                UpdateDocuments(SAPbobsCOM.BoObjectTypes.oOrders, NDoc, True, True)
                            End If
                            ' After the update the form switches to find mode with the same
                            ' number, and item "1" is clicked so the form reloads the recalculated
                            ' document.
                            sboforms.Item(ZeFormUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            sboforms.Item(ZeFormUID).Items.Item("8").Specific.String = NDoc
                            sboforms.Item(ZeFormUID).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        End If
                    End If
                End If
            ElseIf ZeTypeEx = "540000988" Then
                ' Ach_ButtonName opens ModuleAchat_frmLineAchat on the 540000988 form.
                If pEvent.MenuUID = Ach_ButtonName Then
                    If pEvent.MenuUID = Ach_ButtonName Then
                        evntForm = New ModuleAchat_frmLineAchat
                        evntForm.Form_Load(ZeFormUID)
                    End If
                End If
            Else
                Dim Frm As clsSBOForms
                For Each Frm In colSboForms
                    ' AndAlso short-circuits, so the cast to ModuleAchat_frmLineAchat happens only
                    ' for a wrapper of type MG2S_SelLines with the MG2S_NewItem menu. A LastRow of
                    ' -1 opens nothing.
                    If Frm.FormUID = ZeFormUID AndAlso Frm.SBOForm.TypeEx = "MG2S_SelLines" _
                        AndAlso pEvent.MenuUID = "MG2S_NewItem" AndAlso CType(Frm, ModuleAchat_frmLineAchat).LastRow <> -1 Then
                        ' The new FrmArticle receives LastDoc, LastLine and LastRow from the
                        ' selection form before Form_Load, so they are set when it loads.
                        evntForm = New FrmArticle
                        CType(evntForm, FrmArticle).parentDoc = CType(Frm, ModuleAchat_frmLineAchat).LastDoc
                        CType(evntForm, FrmArticle).parentLine = CType(Frm, ModuleAchat_frmLineAchat).LastLine
                        CType(evntForm, FrmArticle).parentRow = CType(Frm, ModuleAchat_frmLineAchat).LastRow
                        evntForm.Form_Load(ZeFormUID)
                    End If
                Next
            End If
            ' Only a form created during this call is added to colSboForms.
            If Not evntForm Is Nothing Then
                colSboForms.Add(evntForm)
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.SBOapp_MenuEvent"
            LastStackTrace = ex.StackTrace
            Call ShowLastError()
        End Try
    End Sub

    ''' <summary>
    ''' On forms 149 and 139, and on 540000988, right-click adds or removes the module's menu
    ''' entries. On any other form the event is forwarded to matching wrappers.
    ''' </summary>
    Public Overrides Sub SBOapp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Try
            Dim ZeFormTypeEx As String
            ZeFormTypeEx = sboforms.Item(eventInfo.FormUID).TypeEx
            If ZeFormTypeEx = "149" OrElse ZeFormTypeEx = "139" Then
                Vte_AddButton(eventInfo)
            ElseIf ZeFormTypeEx = "540000988" Then
                Ach_AddButton(eventInfo)
            Else
                Dim tmpsboform As clsSBOForms
                For Each tmpsboform In colSboForms
                    If tmpsboform.FormUID = eventInfo.FormUID Then
                        tmpsboform.Form_RightClickEvent(eventInfo, BubbleEvent)
                    End If
                Next
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.SBOapp_RightClickEvent"
            LastStackTrace = ex.StackTrace
            Call ShowLastError()
        End Try
    End Sub

    Private Sub Vte_AddButton(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo)
        Call ResetError()
        Try
            If eventInfo.BeforeAction Then
                If Not sboforms.Item(eventInfo.FormUID).Menu.Exists(Vte_ButtonName) Then
                    Dim MenuEnable As Boolean = False
                    ' Form 139 shows the assistant when U_RDR_AO or U_RDR_POR is 'Y', and other
                    ' forms need U_QUT_AO. GetSelect returning "1" means at least one parameter
                    ' row matches.
                    If sboforms.Item(eventInfo.FormUID).TypeEx = "139" Then

                        MenuEnable = MG2S_SBOClass.SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_RDR_AO""='Y' or ""U_RDR_POR""='Y'") = "1"
                    Else
                        MenuEnable = MG2S_SBOClass.SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_QUT_AO""='Y'") = "1"
                    End If
                    If MenuEnable Then
                        sboforms.Item(eventInfo.FormUID).Menu.Add(Vte_ButtonName, "Assistant d'achat", SAPbouiCOM.BoMenuType.mt_STRING, 0)
                        sboforms.Item(eventInfo.FormUID).Menu.Item(Vte_ButtonName).Image = LogoFileRightClick
                    End If
                End If
                ' The price refresh entry depends on U_ACT_PRIX, whichever of the two forms is
                ' open.
                If Not sboforms.Item(eventInfo.FormUID).Menu.Exists(Vte_ActualisePrix) Then
                    If MG2S_SBOClass.SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_ACT_PRIX""='Y'") = "1" Then
                        sboforms.Item(eventInfo.FormUID).Menu.Add(Vte_ActualisePrix, "Actualiser les tarifs", SAPbouiCOM.BoMenuType.mt_STRING, 0)
                        sboforms.Item(eventInfo.FormUID).Menu.Item(Vte_ActualisePrix).Image = LogoFileRightClick
                    End If
                End If
            Else
                If sboforms.Item(eventInfo.FormUID).Menu.Exists(Vte_ButtonName) Then
                    sboforms.Item(eventInfo.FormUID).Menu.RemoveEx(Vte_ButtonName)
                End If
                If sboforms.Item(eventInfo.FormUID).Menu.Exists(Vte_ActualisePrix) Then
                    sboforms.Item(eventInfo.FormUID).Menu.RemoveEx(Vte_ActualisePrix)
                End If
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.Vte_AddButton"
            LastStackTrace = ex.StackTrace
            ' Errors here are written to the log at level 3 through AddLog instead of being shown
            ' in a message box.
            MG2S_SBOClass.SBOTools.AddLog(AppName & " : " & getLastError, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Same add-and-remove cycle for the price confirmation entry on form 540000988, enabled by
    ''' U_CONF_PRIX.
    ''' </summary>
    Private Sub Ach_AddButton(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo)
        Call ResetError()
        Try
            If eventInfo.BeforeAction Then
                If Not sboforms.Item(eventInfo.FormUID).Menu.Exists(Ach_ButtonName) Then
                    If MG2S_SBOClass.SBOTools.GetSelect("Select '1' from ""@MG2S_DVTC_PARAMS_HA"" where ""U_CONF_PRIX""='Y'") = "1" Then
                        sboforms.Item(eventInfo.FormUID).Menu.Add(Ach_ButtonName, "Confirmation des prix", SAPbouiCOM.BoMenuType.mt_STRING, 0)
                        sboforms.Item(eventInfo.FormUID).Menu.Item(Ach_ButtonName).Image = LogoFileRightClick
                    End If
                End If
            Else
                If sboforms.Item(eventInfo.FormUID).Menu.Exists(Ach_ButtonName) Then
                    sboforms.Item(eventInfo.FormUID).Menu.RemoveEx(Ach_ButtonName)
                End If
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.Ach_AddButton"
            LastStackTrace = ex.StackTrace
            MG2S_SBOClass.SBOTools.AddLog(AppName & " : " & getLastError, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the shared ModuleAchat_frmLineAchat.UpdateDocuments. Any exception is shown and
    ''' not rethrown, so SBOapp_MenuEvent still goes on to reload the form.
    ''' </summary>
    Public Sub UpdateDocuments(ByVal doctype As SAPbobsCOM.BoObjectTypes, ByVal DocNum As String, ByVal DoMargeUpdate As Boolean, ByVal DoPriceUpdate As Boolean)
        Try
            ModuleAchat_frmLineAchat.UpdateDocuments(doctype, DocNum, DoMargeUpdate, DoPriceUpdate)
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Achat.UpdateDocuments"
            LastStackTrace = ex.StackTrace
            Call ShowLastError()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the inherited ModuleName to "Achats".
    ''' </summary>
    Public Sub New()
        ModuleName = "Achats"
    End Sub
End Class
