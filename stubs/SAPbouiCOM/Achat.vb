' Stand-in for the SAP Business One client's standard document forms that the Achat module of
' 006_B1SolriTixAchatTools opens and reads: sales quotation (form type 149, menu 2049), sales order (139, menu
' 2050), purchase quotation (540000988, menu 2320), and the item form (150, menu 3073). Choosing the menu entry opens the form in add mode with the
' items the module reads: "8" (document number) and "1" (the add / find / OK button). Pressing "1" in find mode
' loads the document whose number is in "8": the form goes to OK mode and the client raises the form data load
' event. Written from those callers.
Namespace SAPbouiCOM
    Partial Public Class Application
        ''' <summary>Menu UID, form type, object type and header table of each standard document form.</summary>
        Friend Shared ReadOnly DocumentForms As String(,) = {{"2049", "149", "23", "OQUT"}, {"2050", "139", "17", "ORDR"}, {"2320", "540000988", "540000006", "OPQT"}}
        Private Shared _DocumentFormCount As Integer = 0

        ''' <summary>The client's work for a menu entry of a standard document form: the form opens in add mode.</summary>
        Friend Sub OpenDocumentForm(ByVal MenuUID As String)
            ' The item form (menu 3073): type 150 in add mode, "5" the item code and "7" its name on its OITM data
            ' source, "1" to add or update.
            If MenuUID = "3073" Then
                _DocumentFormCount += 1
                LoadBatchActions("<Application><forms><action type=""add""><form uid=""F_150_" & _DocumentFormCount.ToString & """ FormType=""150"" mode=""3"" title=""""><items><action type=""add"">" &
                                 "<item uid=""5"" type=""16""><specific><databind databound=""1"" table=""OITM"" alias=""ItemCode""/></specific></item>" &
                                 "<item uid=""7"" type=""16""><specific><databind databound=""1"" table=""OITM"" alias=""ItemName""/></specific></item>" &
                                 "<item uid=""1"" type=""4""><specific caption=""Ajouter""/></item></action></items></form></action></forms></Application>")
            End If
            For i As Integer = 0 To DocumentForms.GetLength(0) - 1
                If DocumentForms(i, 0) = MenuUID Then
                    _DocumentFormCount += 1
                    LoadBatchActions("<Application><forms><action type=""add""><form uid=""F_" & DocumentForms(i, 1) & "_" & _DocumentFormCount.ToString &
                                     """ FormType=""" & DocumentForms(i, 1) & """ mode=""3"" title=""""><items><action type=""add"">" &
                                     "<item uid=""8"" type=""16""/><item uid=""1"" type=""4""><specific caption=""Ajouter""/></item>" &
                                     "</action></items></form></action></forms></Application>")
                End If
            Next
        End Sub
    End Class

    Partial Public Class Form
        ''' <summary>The client's work when "1" of a standard document form is pressed in find mode: the document
        ''' numbered in "8" is shown (OK mode, form data load event), or the status bar says none matches.</summary>
        Friend Sub DocumentFormPressed(ByVal ItemUID As String)
            If TypeEx = "150" Then
                ItemFormPressed(ItemUID)
                Return
            End If
            If ItemUID <> "1" OrElse Mode <> BoFormMode.fm_FIND_MODE Then Return
            For i As Integer = 0 To Application.DocumentForms.GetLength(0) - 1
                If Application.DocumentForms(i, 1) = TypeEx Then
                    Dim rs As SAPbobsCOM.Recordset = App.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery("SELECT ""DocEntry"" FROM " & Application.DocumentForms(i, 3) & " WHERE ""DocNum""=@p0", CType(Items.Item("8").Specific, EditText).Value)
                    If rs.EoF Then
                        App.ShowStatus("Aucun enregistrement correspondant")
                        Return
                    End If
                    Mode = BoFormMode.fm_OK_MODE
                    App.RaiseFormDataEvent(New BusinessObjectInfo With {.FormUID = UniqueID, .FormTypeEx = TypeEx, .Type = Application.DocumentForms(i, 2),
                        .EventType = BoEventTypes.et_FORM_DATA_LOAD,
                        .ObjectKey = "<?xml version=""1.0"" encoding=""UTF-16"" ?><DocumentParams><DocEntry>" & rs.Fields.Item(0).Value.ToString & "</DocEntry></DocumentParams>"})
                End If
            Next
        End Sub

        ''' <summary>The client's work when "1" of the item form is pressed: in add mode the item of its OITM data
        ''' source is added (the form goes to OK mode), in OK or update mode it is updated; then the form data event.</summary>
        Private Sub ItemFormPressed(ByVal ItemUID As String)
            If ItemUID <> "1" OrElse Mode = BoFormMode.fm_FIND_MODE Then Return
            Dim ds As DBDataSource = DataSources.DBDataSources.Item("OITM")
            Dim itm As SAPbobsCOM.Items = App.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            Dim adding As Boolean = Mode = BoFormMode.fm_ADD_MODE
            If Not adding AndAlso Not itm.GetByKey(ds.GetValue("ItemCode", 0)) Then Return
            itm.ItemCode = ds.GetValue("ItemCode", 0)
            itm.ItemName = ds.GetValue("ItemName", 0)
            itm.Mainsupplier = ds.GetValue("CardCode", 0)
            If If(adding, itm.Add(), itm.Update()) <> 0 Then
                App.ShowStatus(App.Company.GetDICompany().GetLastErrorDescription)
                Return
            End If
            Mode = BoFormMode.fm_OK_MODE
            App.RaiseFormDataEvent(New BusinessObjectInfo With {.FormUID = UniqueID, .FormTypeEx = TypeEx, .Type = "4",
                .EventType = If(adding, BoEventTypes.et_FORM_DATA_ADD, BoEventTypes.et_FORM_DATA_UPDATE),
                .ObjectKey = "<?xml version=""1.0"" encoding=""UTF-16"" ?><ItemParams><ItemCode>" & Security.SecurityElement.Escape(itm.ItemCode) & "</ItemCode></ItemParams>"})
        End Sub
    End Class
End Namespace
