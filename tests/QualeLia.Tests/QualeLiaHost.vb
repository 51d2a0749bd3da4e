Imports System.IO

''' <summary>
''' Does the extension host's part for the tests of 003: a company file with a customer and a line user field of the
''' marketing documents (U_Remarque), the stand-in client started on it, an ADO connection, and the plug-in
''' clsUpdateLinesDocs handed the host's members (then CheckInstall and LoadFilter unless pInstall is False).
''' </summary>
Friend Class QualeLiaHost
    Implements IDisposable

    Public ReadOnly File As String = Path.Combine(Path.GetTempPath(), "QualeLia_" & Guid.NewGuid.ToString("N") & ".sqlite")
    Public ReadOnly App As SAPbouiCOM.Application
    Public ReadOnly Comp As SAPbobsCOM.Company
    Public ReadOnly Cn As New ADODB.Connection
    Public ReadOnly Ext As New QualeLia.clsUpdateLinesDocs

    Public Sub New(Optional ByVal pInstall As Boolean = True)
        App = SAPbouiCOM.Application.Start(File)
        Comp = App.Company.GetDICompany()
        Cn.Open("Data Source=" & File)
        MG2S_SBOClass.SBOTools.SBOapp = App
        MG2S_SBOClass.SBOTools.SBOcomp = Comp
        Ext.sboapp = App : Ext.sbocomp = Comp : Ext.sboforms = App.Forms : Ext.adocnSBO = Cn
        Exec("INSERT INTO OCRD (""CardCode"", ""CardName"", ""CardType"") VALUES (@p0, @p1, 'C')", "C0001", "Client")
        Dim uf As SAPbobsCOM.UserFieldsMD = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        uf.TableName = "INV1" : uf.Name = "Remarque" : uf.Description = "Remarque" : uf.Size = 100
        If uf.Add() <> 0 Then Throw New Exception(Comp.GetLastErrorDescription)
        If pInstall AndAlso Not (Ext.CheckInstall(False) AndAlso Ext.LoadFilter()) Then Throw New Exception(Ext.LastErrorDesc)
    End Sub

    ''' <summary>A rule of @SYMETIX_DIMAJ_DOCL.</summary>
    Public Sub AddRule(ByVal code As String, ByVal formType As String, ByVal field As String, Optional ByVal diProp As String = "", Optional ByVal check As String = "", Optional ByVal descr As String = "", Optional ByVal closedLine As String = "Y")
        Exec("INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (""Code"", ""Name"", ""U_FormType"", ""U_SQL_FieldName"", ""U_DI_PropName"", ""U_SQL_CHECK"", ""U_FieldDescr"", ""U_UPDZU_CLOSEDLINE"") VALUES (@p0, @p0, @p1, @p2, @p3, @p4, @p5, @p6)", code, formType, field, diProp, check, descr, closedLine)
    End Sub

    ''' <summary>A document of the customer with one line per item (quantity 2, or qty), each based on the same line
    ''' of the document baseEntry of type baseType when given. Its DocEntry.</summary>
    Public Function AddDoc(ByVal type As SAPbobsCOM.BoObjectTypes, ByVal items As String(), Optional ByVal baseType As Integer = -1, Optional ByVal baseEntry As Integer = 0, Optional ByVal qty As Double() = Nothing) As Integer
        Dim d As SAPbobsCOM.Documents = Comp.GetBusinessObject(type)
        d.CardCode = "C0001"
        For i As Integer = 0 To items.Length - 1
            If i > 0 Then d.Lines.Add()
            d.Lines.ItemCode = items(i) : d.Lines.ItemDescription = "Article " & items(i) : d.Lines.Quantity = If(qty Is Nothing, 2, qty(i))
            If baseType >= 0 Then d.Lines.BaseType = baseType : d.Lines.BaseEntry = baseEntry : d.Lines.BaseLine = i
        Next
        If d.Add() <> 0 Then Throw New Exception(Comp.GetLastErrorDescription)
        Return CInt(Comp.GetNewObjectKey())
    End Function

    ''' <summary>A person opens the document (its data loaded), right-clicks it and chooses "Outil de mise à jour des
    ''' lignes": the tool's form, or Nothing when the entry is not enabled.</summary>
    Public Function OpenTool(ByVal type As SAPbouiCOM.BoFormObjectEnum, ByVal docEntry As Integer) As SAPbouiCOM.Form
        App.OpenForm(type, "", docEntry.ToString)
        Dim f As SAPbouiCOM.Form = App.Forms.ActiveForm
        App.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD})
        If Not App.RaiseRightClickEvent(New SAPbouiCOM.ContextMenuInfo With {.FormUID = f.UniqueID}, "SYMETIX_UPD_LINES-" & f.UniqueID) Then Return Nothing
        Return App.Forms.ActiveForm
    End Function

    Public Shared Function Grid(ByVal f As SAPbouiCOM.Form) As SAPbouiCOM.Grid
        Return f.Items.Item("5").Specific
    End Function

    Public Sub Exec(ByVal sql As String, ParamArray values As Object())
        Dim rs As SAPbobsCOM.Recordset = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
    End Sub

    ''' <summary>The first column of a query's rows, as the DI API gives the values.</summary>
    Public Function Col(ByVal sql As String, ParamArray values As Object()) As List(Of Object)
        Dim rs As SAPbobsCOM.Recordset = Comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql, values)
        Dim l As New List(Of Object)
        While Not rs.EoF
            l.Add(rs.Fields.Item(0).Value)
            rs.MoveNext()
        End While
        Return l
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cn.Close()
        App.ShutDown()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(File)
    End Sub
End Class
