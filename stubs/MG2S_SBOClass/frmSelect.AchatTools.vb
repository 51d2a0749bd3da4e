' Stand-in for the maker's MG2S_SBOClass.frmSelect and clsSBOFormsReader, as 006_B1SolriTixAchatTools calls them.
Namespace MG2S_SBOClass

    ''' <summary>A selection window in the client: a grid of the rows of SQL_Select, OK ("1") and Cancel ("2").
    ''' OK raises SelectCompleted with the KeyColumn values of the selected rows and closes it.</summary>
    Public Class frmSelect
        Private Shared ReadOnly _Opened As New List(Of frmSelect)
        Private Shared _Count As Integer = 0
        Private ReadOnly _ParentFormUID As String
        Private ReadOnly _Form As SAPbouiCOM.Form
        Public KeyColumn As String = ""

        Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)

        Public Sub New(ByVal pParentFormUID As String, ByVal pMultiSelection As Boolean, ByVal pSettingsKey As String)
            _ParentFormUID = pParentFormUID
            _Count += 1
            Dim uid As String = "MG2S_Sel" & _Count.ToString
            SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""MG2S_frmSelect"" title="""">" &
                "<datasources><DataTables><DataTable Uid=""dtSel""/></DataTables></datasources><items><action type=""add"">" &
                "<item uid=""gSel"" type=""128"" left=""5"" top=""5"" width=""500"" height=""300""><specific DataTable=""dtSel"" SelectionMode=""" & If(pMultiSelection, "2", "1") & """/></item>" &
                "<item uid=""1"" type=""4"" left=""5"" top=""315"" width=""65"" height=""20""><specific caption=""OK""/></item>" &
                "<item uid=""2"" type=""4"" left=""75"" top=""315"" width=""65"" height=""20""><specific caption=""Annuler""/></item>" &
                "</action></items></form></action></forms></Application>")
            _Form = SBOapp.Forms.Item(uid)
            _Opened.Add(Me)
        End Sub

        Public Property title As String
            Get
                Return _Form.Title
            End Get
            Set(ByVal value As String)
                _Form.Title = value
            End Set
        End Property

        ''' <summary>The query whose rows are offered (on pComp, else the add-on's company).</summary>
        Public WriteOnly Property SQL_Select(ByVal pKeepSelection As Boolean, ByVal pComp As SAPbobsCOM.Company) As String
            Set(ByVal value As String)
                Dim oGrid As SAPbouiCOM.Grid = _Form.Items.Item("gSel").Specific
                Dim dt As New UI.DataTable(oGrid.DataTable)
                dt.ExecuteQuery(value, pComp)
            End Set
        End Property

        ''' <summary>The client's item events, handed on by the add-on: OK and Cancel of the open selection windows.</summary>
        Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
            If pEvent.BeforeAction OrElse pEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then Return
            Dim f As frmSelect = _Opened.Find(Function(x) x._Form.UniqueID = pFormUID)
            If f Is Nothing OrElse (pEvent.ItemUID <> "1" AndAlso pEvent.ItemUID <> "2") Then Return
            Dim sel As New Collection
            If pEvent.ItemUID = "1" Then
                Dim oGrid As SAPbouiCOM.Grid = f._Form.Items.Item("gSel").Specific
                For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    Dim r As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))
                    If r >= 0 Then sel.Add(oGrid.DataTable.GetValue(f.KeyColumn, r))
                Next
            End If
            _Opened.Remove(f)
            f._Form.Close()
            If pEvent.ItemUID = "1" Then f.Complete(sel)
        End Sub

        Private Sub Complete(ByVal pSelected As Collection)
            RaiseEvent SelectCompleted(_ParentFormUID, pSelected)
        End Sub
    End Class

    ''' <summary>The values of a form's DataTable read once into memory.</summary>
    Public Class clsSBOFormsReader
        Private ReadOnly _Rows As New List(Of Dictionary(Of String, Object))

        Public Sub ReadDataTable(ByVal pDataTable As SAPbouiCOM.DataTable)
            _Rows.Clear()
            For r As Integer = 0 To pDataTable.Rows.Count - 1
                Dim d As New Dictionary(Of String, Object)
                For c As Integer = 0 To pDataTable.Columns.Count - 1
                    d(pDataTable.Columns.Item(c).Name) = pDataTable.GetValue(c, r)
                Next
                _Rows.Add(d)
            Next
        End Sub

        Public ReadOnly Property DataTable_Count As Integer
            Get
                Return _Rows.Count
            End Get
        End Property

        Public ReadOnly Property DataTable_Value(ByVal pRow As Integer, ByVal pColName As String) As Object
            Get
                Return _Rows(pRow)(pColName)
            End Get
        End Property
    End Class
End Namespace
