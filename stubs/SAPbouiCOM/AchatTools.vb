' Stand-in for the UI API (SAPbouiCOM) members that 006_B1SolriTixAchatTools calls beyond the stand-in's core:
' combo boxes (items and grid columns) and their valid values. Written from those callers.
Namespace SAPbouiCOM

    ''' <summary>A combo box item; bound to a user data source, its value is the data source's.</summary>
    Partial Public Class ComboBox
        Friend ReadOnly Item As Item
        Private _Value As String = ""
        Private _Alias As String = ""
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property ExpandType As BoExpandType = BoExpandType.et_DescriptionOnly

        Friend Sub New(ByVal pItem As Item)
            Item = pItem
        End Sub

        Friend Sub ApplySpecific(ByVal sp As Xml.XmlElement)
            Dim b As Xml.XmlElement = sp.SelectSingleNode("databind")
            If b IsNot Nothing AndAlso Form.Attr(b, "databound") = "1" AndAlso Form.Attr(b, "table") = "" Then _Alias = Form.Attr(b, "alias")
            For Each v As Xml.XmlElement In sp.SelectNodes("ValidValues/action/ValidValue")
                ValidValues.Add(Form.Attr(v, "value"), Form.Attr(v, "description"))
            Next
        End Sub

        Public ReadOnly Property Value As String
            Get
                If _Alias <> "" Then Return Item.Form.DataSources.UserDataSources.Item(_Alias).Value
                Return _Value
            End Get
        End Property

        ''' <summary>The selected valid value, or Nothing.</summary>
        Public ReadOnly Property Selected As ValidValue
            Get
                Return ValidValues.Find(Value)
            End Get
        End Property

        ''' <summary>What a person's choice does: the value (by value, description or index) becomes the combo's
        ''' (and its data source's), then et_COMBO_SELECT is raised before and after.</summary>
        Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v As ValidValue
            Select Case SearchKey
                Case BoSearchKey.psk_Index : v = ValidValues.Item(CInt(Index))
                Case BoSearchKey.psk_ByDescription : v = ValidValues.List.Find(Function(x) x.Description = CStr(Index))
                Case Else : v = ValidValues.Find(CStr(Index))
            End Select
            If v Is Nothing Then Throw New Runtime.InteropServices.COMException("ComboBox - Invalid value [" & CStr(Index) & "]", -1)
            SetValue(v.Value)
            Item.Form.App.RaiseItemAction(Item.Form, Item.UniqueID, BoEventTypes.et_COMBO_SELECT, -1, "")
        End Sub

        ''' <summary>Selects without events (a value set by code).</summary>
        Public Sub SelectExclusive(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v As ValidValue = If(SearchKey = BoSearchKey.psk_Index, ValidValues.Item(CInt(Index)), ValidValues.Find(CStr(Index)))
            If v IsNot Nothing Then SetValue(v.Value)
        End Sub

        Private Sub SetValue(ByVal v As String)
            If _Alias <> "" Then Item.Form.DataSources.UserDataSources.Item(_Alias).Value = v Else _Value = v
        End Sub
    End Class

    Partial Public Class ValidValues
        Friend ReadOnly List As New List(Of ValidValue)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As ValidValue
            If TypeOf Index Is String Then Return Find(CStr(Index))
            Return List(CInt(Index))
        End Function

        Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
            If Find(Value) IsNot Nothing Then Throw New Runtime.InteropServices.COMException("ValidValues - Value already exists [" & Value & "]", -1)
            Dim v As New ValidValue(Value, Description)
            List.Add(v)
            Return v
        End Function

        Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            List.Remove(If(SearchKey = BoSearchKey.psk_Index, List(CInt(Index)), Find(CStr(Index))))
        End Sub

        Friend Function Find(ByVal pValue As String) As ValidValue
            Return List.Find(Function(x) x.Value = pValue)
        End Function
    End Class

    Partial Public Class ValidValue
        Public ReadOnly Property Value As String
        Public ReadOnly Property Description As String

        Friend Sub New(ByVal pValue As String, ByVal pDescription As String)
            _Value = pValue
            _Description = pDescription
        End Sub
    End Class

    ''' <summary>A grid column shown as a combo box of valid values.</summary>
    Partial Public Class ComboBoxColumn
        Inherits GridColumn
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
        Public Property ExpandType As BoExpandType = BoExpandType.et_DescriptionOnly

        Friend Sub New(ByVal g As Grid, ByVal uid As String)
            MyBase.New(g, uid)
        End Sub
    End Class

End Namespace
