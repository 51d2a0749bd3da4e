' Stand-in additions (SAPbouiCOM, UI API) for 006's reference-base module (clsModuleBaseReference and its forms):
' values set by the add-on's own threads (the import assistant imports on a thread of its own) are its code's; the
' valid values that a batch adds to the combo boxes of an open form (the maintenance assistant's filters); the check
' boxes of its forms (a person's click turns the bound data source from its "off" value to its "on" value and back).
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

    ''' <summary>A check box; bound to a user data source, it is checked when the data source holds its "on" value.</summary>
    Partial Public Class CheckBox
        Friend ReadOnly Item As Item
        Private _Alias As String = ""
        Private _Checked As Boolean = False
        Public Property Caption As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Caption = Form.Attr(sp, "caption")
            ValOn = Form.Attr(sp, "val_on", "Y")
            ValOff = Form.Attr(sp, "val_off", "N")
            Dim b As Xml.XmlElement = sp.SelectSingleNode("databind")
            If b IsNot Nothing AndAlso Form.Attr(b, "databound") = "1" AndAlso Form.Attr(b, "table") = "" Then _Alias = Form.Attr(b, "alias")
        End Sub

        Public Property Checked As Boolean
            Get
                If _Alias <> "" Then Return Item.Form.DataSources.UserDataSources.Item(_Alias).ValueEx = ValOn
                Return _Checked
            End Get
            Set(ByVal value As Boolean)
                If _Alias <> "" Then Item.Form.DataSources.UserDataSources.Item(_Alias).ValueEx = If(value, ValOn, ValOff) Else _Checked = value
            End Set
        End Property
    End Class

    Partial Public Class DataTable
        ''' <summary>A query run again lays the grids shown on it out anew: their cells' settings start over.</summary>
        Friend Sub ResetGridCells()
            For i As Integer = 0 To Form.Items.Count - 1
                Dim g As Grid = TryCast(Form.Items.Item(i).Specific, Grid)
                If g IsNot Nothing AndAlso g.DataTable Is Me Then g.CommonSetting.Cells.Clear()
            Next
        End Sub
    End Class
End Namespace
