Partial Public Class FrmArticle

    ''' <summary>
    ''' Prepares the new item form pFormUID from line pLineNum of document pDocEntry (pDocType "PQT":
    ''' a purchase quotation): the form goes to add mode, the line's description becomes the item
    ''' name and the document's supplier its preferred vendor. The user adds the item; its code
    ''' comes back through Form_FormDataEvent.
    ''' </summary>
    Public Sub AssistantCreationArticle_AutoCreate(ByVal pDocEntry As Integer, ByVal pLineNum As Integer, ByVal pDocType As String, ByVal pFormUID As String)
        Dim oDoc As SAPbobsCOM.Documents = Nothing
        Select Case pDocType
            Case "PQT"
                oDoc = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseQuotations)
        End Select
        If oDoc Is Nothing OrElse Not oDoc.GetByKey(pDocEntry) Then Exit Sub

        For i As Integer = 0 To oDoc.Lines.Count - 1
            oDoc.Lines.SetCurrentLine(i)
            If oDoc.Lines.LineNum = pLineNum Then
                Dim oForm As SAPbouiCOM.Form = clsModules.sboforms.Item(pFormUID)
                oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
                With oForm.DataSources.DBDataSources.Item("OITM")
                    .SetValue("ItemName", 0, oDoc.Lines.ItemDescription)
                    .SetValue("CardCode", 0, oDoc.CardCode)
                End With
                Exit For
            End If
        Next
    End Sub

End Class
