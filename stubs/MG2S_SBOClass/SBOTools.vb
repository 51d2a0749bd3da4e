' Stand-in for the maker's MG2S_SBOClass.SBOTools (formerly IXVINOR_SBOClass.SBOTools): the add-on's client and
' company connections, queries, status bar, form loading with saved settings, the report engine, DI helpers.
' Only the members that the project's files call, written from those callers; others add theirs in their own
' files (Partial).
Imports MG2S_ClassLib.Objets

Namespace MG2S_SBOClass
    Partial Public Module SBOTools
        ''' <summary>The client the add-on is connected to.</summary>
        Public SBOapp As SAPbouiCOM.Application
        ''' <summary>The client's DI connection to the company.</summary>
        Public SBOcomp As SAPbobsCOM.Company
        ''' <summary>The add-on's own DI connection to the same company (used for its transactions).</summary>
        Public SBOComp2 As SAPbobsCOM.Company
        ''' <summary>The add-on's name (settings, reports).</summary>
        Public AppName As String = ""
        ''' <summary>Database logon handed to the reports.</summary>
        Public SQLLogin As String = ""
        Public SQLPassword As String = ""

        Private _Crystal As MG2S_CrystalInterface.ICrystalDefinition

        ''' <summary>The report engine.</summary>
        Public ReadOnly Property Crystal As MG2S_CrystalInterface.ICrystalDefinition
            Get
                If _Crystal Is Nothing Then _Crystal = IXVINOR_CrystalTools.Tools.getCrystalTools(AppName)
                Return _Crystal
            End Get
        End Property

        ''' <summary>The first column of the first row of a query, as text ("" when there is no row).</summary>
        Public Function GetSelect(ByVal pSQL As String, Optional ByVal pComp As SAPbobsCOM.Company = Nothing) As String
            Dim rs As SAPbobsCOM.Recordset = If(pComp, SBOcomp).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL)
            If rs.EoF Then Return ""
            Return rs.Fields.Item(0).Value.ToString
        End Function

        Public Sub SetStatusBarMessage(ByVal pMessage As String, Optional ByVal pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pIsError As Boolean = True)
            SBOapp.SetStatusBarMessage(pMessage, pTime, pIsError)
        End Sub

        ''' <summary>Loads a form from its .srf XML in the client, at the place and size saved for its form type.</summary>
        Public Function LoadFormWithSettings(ByVal pAppName As String, ByVal pXML As Xml.XmlDocument, Optional ByVal pSettingsKey As String = "") As SAPbouiCOM.Form
            Dim oForm As Xml.XmlElement = pXML.SelectSingleNode("/Application/forms/action/form")
            Dim section As String = "Forms\" & oForm.GetAttribute("FormType") & pSettingsKey
            For Each a As String In New String() {"left", "top", "width", "height"}
                Dim v As String = LocalGetSetting(pAppName, section, a, "")
                If v <> "" Then oForm.SetAttribute(a, v)
            Next
            SBOapp.LoadBatchActions(pXML.InnerXml)
            Return SBOapp.Forms.Item(oForm.GetAttribute("uid"))
        End Function

        ''' <summary>Saves the place and size of a form for its form type (read back by LoadFormWithSettings).</summary>
        Public Sub FormSaveSettings(ByVal pAppName As String, ByVal pFormUID As String, Optional ByVal pSavePosition As Boolean = True, Optional ByVal pSaveColumns As Boolean = False, Optional ByVal pSettingsKey As String = "")
            Dim f As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
            Dim section As String = "Forms\" & f.TypeEx & pSettingsKey
            If pSavePosition Then
                LocalSaveSetting(pAppName, section, "left", f.Left.ToString)
                LocalSaveSetting(pAppName, section, "top", f.Top.ToString)
                LocalSaveSetting(pAppName, section, "width", f.Width.ToString)
                LocalSaveSetting(pAppName, section, "height", f.Height.ToString)
            End If
        End Sub

        ''' <summary>Installs the user tables, fields and keys of a .o1umd file (see UserMetaDataDefinitionsManager);
        ''' True when anything was created or changed.</summary>
        Public Function CheckInstall(ByVal pFile As String, Optional ByVal pCreate As Boolean = True, Optional ByVal pRemove As Boolean = False, Optional ByVal pUpdate As Boolean = True, Optional ByVal pShowProgress As Boolean = True, Optional ByVal pProgress As Object = Nothing, Optional ByVal pLog As Object = Nothing) As Boolean
            Dim m As New DI.UserMetaDataDefinitionsManager
            Return m.DoCheckInstall(pFile, pCreate, pRemove, pUpdate, pShowProgress, pProgress, pLog)
        End Function

        Partial Public Class DI
            ''' <summary>Copies the user fields (U_) of a document or of its current line to another that has them.</summary>
            Public Shared Sub UserFieldsCopy(ByVal pSource As Object, ByVal pTarget As Object, Optional ByVal pOnlyCommon As Boolean = True)
                Dim src As SAPbobsCOM.Fields = pSource.UserFields.Fields
                Dim dst As SAPbobsCOM.Fields = pTarget.UserFields.Fields
                Dim names As New List(Of String)
                For i As Integer = 0 To dst.Count - 1
                    names.Add(dst.Item(i).Name)
                Next
                For i As Integer = 0 To src.Count - 1
                    Dim f As SAPbobsCOM.Field = src.Item(i)
                    If names.Contains(f.Name) OrElse Not pOnlyCommon Then dst.Item(f.Name).Value = f.Value
                Next
            End Sub

            ''' <summary>Hands out the DI objects of one company (Nothing: the client's) and lets them go on Dispose.</summary>
            Partial Public Class BusinessObjectManager
                Implements IDisposable
                Private ReadOnly _Comp As SAPbobsCOM.Company
                Private ReadOnly _Objects As New List(Of Object)

                Public Sub New(ByVal pComp As SAPbobsCOM.Company)
                    _Comp = If(pComp, SBOcomp)
                End Sub

                Public Function GetBusinessObject(ByVal pType As SAPbobsCOM.BoObjectTypes) As Object
                    Dim o As Object = _Comp.GetBusinessObject(pType)
                    _Objects.Add(o)
                    Return o
                End Function

                Public Sub Dispose() Implements IDisposable.Dispose
                    _Objects.Clear()
                End Sub
            End Class
        End Class
    End Module
End Namespace
