' Opens a form through a menu activation, waits until it is the active form, and starts article
' auto-creation for a line of a parent form. The caller sets the public parent fields before
' Form_Load, and Form_Load also records the parent form UID. When the opened form saves an update,
' the data event captures the saved item code. A background thread then reloads that item into the
' parent grid row. A shared helper reports whether the creation assistant is enabled by checking a
' user table for rows.
Imports System.Xml
Imports System.Threading
Imports MG2S_ClassLib
Imports MG2S_SBOClass

Imports SBOW = MG2S_SBOClass.SBOTools
Imports N = MG2S_ClassLib.Objets


Partial Public Class FrmArticle
    Inherits clsSBOForms

#Region "Proprietes"

    ''' <summary>
    ''' Passed with parentLine to the auto-creation call in Form_Load, so both must be set before
    ''' that method runs.
    ''' </summary>
    Public parentDoc As Integer
    Public parentLine As Integer
    ''' <summary>
    ''' Row number in the parent form's grid, converted to a data table row index before the item is
    ''' reloaded.
    ''' </summary>
    Public parentRow As Integer
    Dim parentForm As String
    ''' <summary>
    ''' Written by the data event handler and read by the background thread that reloads the parent
    ''' row.
    ''' </summary>
    Dim ItemCode As String
    Dim t As Thread

#End Region
#Region "Overrides"

    Public Overrides Sub Form_Load(Optional ByVal pformUid As String = "")

        ' The argument is the calling form's UID, not this form's own, which is taken from the
        ' active form below.
        parentForm = pformUid
        clsModules.sboapp.ActivateMenuItem("3073")

        'Wait for activation of the form'
        Do Until clsModules.sboapp.Forms.ActiveForm.TypeEx = "150"
            System.Threading.Thread.Sleep(20)
        Loop

        ' Binds this instance to the newly activated form, so module dispatch that compares
        ' FormUID reaches it.
        SBOForm = clsModules.sboapp.Forms.ActiveForm
        FormUID = clsModules.sboapp.Forms.ActiveForm.UniqueID

        AssistantCreationArticle_AutoCreate(parentDoc, parentLine, "PQT", FormUID)
    End Sub
    

    ''' <summary>
    ''' Form_FormDataEvent
    ''' </summary>
    ''' <param name="BusinessObjectInfo"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Form_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        '*****************************************************************************************
        '*
        '*  FrmArticle.Form_FormDataEvent()
        '*
        '*****************************************************************************************

        Dim xDoc As XmlDocument
        Dim xNode As XmlNode

        'Article Item (Item Master Data)
        If (BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE _
            And BusinessObjectInfo.ActionSuccess And Not BusinessObjectInfo.BeforeAction) Then

            xDoc = New XmlDocument()
            xDoc.InnerXml = BusinessObjectInfo.ObjectKey
            ' If several ItemCode nodes match, the loop keeps only the last one.
            For Each xNode In xDoc.SelectNodes("//ItemParams//ItemCode")
                ItemCode = xNode.InnerText
            Next

            ' The reload runs on its own thread, so this handler returns before the parent grid is
            ' updated.
            t = New Thread(AddressOf updateItemCode)
            t.Start()

        End If

    End Sub
#End Region
    ''' <summary>
    ''' Recharge l'article dans la ligne de la fiche parente.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub updateItemCode()

        Try
            Dim rs As SAPbobsCOM.Recordset = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Serves as an existence check: without a matching row, nothing is reloaded.
            rs.DoQuery("select ""ItemCode"", ""ItemName"" from OITM where ""ItemCode""='" & Objets.StrClean(ItemCode, False) & "'")

            If SBOTools.FormExists(parentForm) AndAlso Not rs.EoF Then
                Dim oMatrix As SAPbouiCOM.Grid = clsModules.sboforms.Item(parentForm).Items.Item("ZeGrid").Specific
                ' The grid row number is converted to the matching data table row before loading,
                ' since LoadItemsData receives that index.
                Dim idx As Integer = oMatrix.GetDataTableRowIndex(parentRow)

                ModuleAchat_frmLineAchat.LoadItemsData(parentForm, idx, ItemCode)
            End If

            ' Runs whether or not the row was reloaded, bringing the parent form back into focus.
            clsModules.sboforms.Item(parentForm).Select()
        Catch ex As Exception
            SBOW.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        
    End Sub

#Region "AutoCreation des Articles"

    ''' <summary>
    ''' Determine si la fonction d'assistant de creation d'article est active pour ce client.
    ''' </summary>
    ''' <returns>Vrai si la fonction d'assistant de creation d'article est active pour ce client.</returns>
    ''' <remarks></remarks>
    Public Shared Function AssistantCreationArticle_Activated() As Boolean

        Dim rs As SAPbobsCOM.Recordset = clsModules.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Only whether a row exists matters, so an empty table means the assistant is off.
        rs.DoQuery("select 1 from ""@MG2S_DVTC_OITMASS""")

        Return Not rs.EoF
    End Function

#End Region

End Class
