' Stand-in additions (SAPbouiCOM, UI API) for 006's reference-base module (clsModuleBaseReference and its forms):
' values set by the add-on's own threads (the import assistant imports on a thread of its own) are its code's; the
' valid values that a batch adds to the combo boxes of an open form (the maintenance assistant's filters).
Namespace SAPbouiCOM
    Partial Public Class Application
        ''' <summary>The thread a person acts from: the one that started the client.</summary>
        Private ReadOnly _PersonThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId

        ''' <summary>A value set now (DataTable.SetValue, EditText.Value) is a person's: outside of the add-ons' event
        ''' handlers and on the thread that started the client, not on a thread of an add-on.</summary>
        Friend Function ByAPerson() As Boolean
            Return InHandlers = 0 AndAlso Threading.Thread.CurrentThread.ManagedThreadId = _PersonThread
        End Function

        ''' <summary>The forms' updates of a batch: valid values added to combo boxes
        ''' (forms/action type="update"/form/items/action type="update"/item/specific/ValidValues/action type="add").</summary>
        Friend Sub UpdateFormsFromXml(ByVal doc As Xml.XmlDocument)
            For Each n As Xml.XmlElement In doc.SelectNodes("/Application/forms/action[@type='update']/form")
                Dim f As Form = Forms.Item(n.GetAttribute("uid"))
                For Each i As Xml.XmlElement In n.SelectNodes("items/action[@type='update']/item")
                    Dim cb As ComboBox = TryCast(f.Items.Item(i.GetAttribute("uid")).Specific, ComboBox)
                    If cb Is Nothing Then Continue For
                    For Each v As Xml.XmlElement In i.SelectNodes("specific/ValidValues/action[@type='add']/ValidValue")
                        cb.ValidValues.Add(v.GetAttribute("value"), v.GetAttribute("description"))
                    Next
                Next
            Next
        End Sub
    End Class
End Namespace
