Partial Public Class ModuleBaseRef_frmGenConcatenation

    ''' <summary>
    ''' Opens the concatenation / recoding sub-form of the import assistant. The caller sets Mode,
    ''' parentform and parentdtrow first, then fills fileVals with the file's column names and
    ''' SourceVal (and RecodName in recoding mode) from the mapping row.
    ''' </summary>
    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")
        Try
            Dim oXmlDoc As New System.Xml.XmlDocument
            ' One form UID per open instance, as in ModuleBaseRef_frmDefRecodification.
            FormUID = "SYMETIX_DVConcat" & TypeCount.ToString
            TypeCount += 1
            oXmlDoc.Load(MG2S_ClassLib.Objets.AppPath(True) & "ModuleBaseRef_frmGenConcatenation.srf")
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOForm = MG2S_SBOClass.SBOTools.LoadFormWithSettings(clsModules.AppName, oXmlDoc, "")
            fileVals = SBOForm.Items.Item("cFileValue").Specific
            SourceVal = SBOForm.DataSources.UserDataSources.Item("SourceVal")
            RecodName = SBOForm.DataSources.UserDataSources.Item("RecodName")
            If Mode = enMode.Recodification Then
                ReloadRecod()
            Else
                SBOForm.Items.Item("cRecodName").Visible = False
                SBOForm.Items.Item("bDefRecod").Visible = False
            End If
        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage(clsModules.AppName & " : Assitant d'import : Form_Load :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

End Class
