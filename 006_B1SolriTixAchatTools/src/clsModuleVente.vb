' Sales module of the add-on. It installs the free-goods objects when a parameter flag allows it,
' exposes a menu entry for them, and routes client events to the forms it has registered. The flag
' U_GratuitesActif = Y in the parameters table gates both CheckInstall and InitMenu. Item and data
' events reach only entries of ColSboForms whose FormUID matches, so a form takes part only after
' the menu handler has added it. Each handler catches its own errors, stores them in the inherited
' error fields and shows them on the status bar.
Imports System.Windows.Forms

Imports SBOW = MG2S_SBOClass.SBOTools
Imports N = MG2S_ClassLib.Objets
Imports SBOParams = MG2S_SBOClass.SBOTools.Params
Imports RSParams = MG2S_ClassLib.RecordsetTools.Params


Public Class clsModuleVente
    Inherits clsModules

#Region "Install"

    '*****************************************************************************************
    '*
    '* clsModuleVente.CheckInstall()
    '* Check if and what must be installed and install it.
    '*
    '*****************************************************************************************
    Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean

        Try
            ResetError()

            ' Any value other than "Y" skips the installation and still returns True.
            If SBOW.GetSelect("SELECT ""U_GratuitesActif"" FROM ""@MG2S_DVTC_PARAMS""") = "Y" Then
                ' Or keeps a change reported earlier: if Modif arrives True and this install
                ' reports False, Modif stays True.
                Modif = Modif Or SBOW.CheckInstall(My.Application.Info.DirectoryPath & "\dvtc_Gratuits.o1umd", True)
            End If

            Return True

        Catch ex As Exception
            ' On failure the error is stored, not shown, and the False result tells the caller to
            ' read it through getLastError. Modif keeps whatever it held before the exception.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            LastStackTrace = ex.StackTrace
            Return False
        End Try

    End Function

#End Region

#Region "EVENTS"

    Public Overrides Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try

            ' Every registered form with a matching UID receives the event, and because
            ' BubbleEvent is passed by reference, any of them can cancel the action.
            For Each sboform As clsSBOForms In ColSboForms
                If sboform.FormUID = BusinessObjectInfo.FormUID Then
                    sboform.Form_FormDataEvent(BusinessObjectInfo, BubbleEvent)
                End If
            Next

        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Vente.SBOapp_FormDataEvent"
            LastStackTrace = ex.StackTrace
            ShowLastError()
        End Try
        ' Runs after ShowLastError, so a stored error lasts only for its display and the next
        ' event starts clean.
        ResetError()

    End Sub

#End Region

    '*****************************************************************************************
    '*
    '* clsModuleVente.SBOapp_ItemEvent()
    '*
    '*****************************************************************************************
    Overloads Overrides Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        ResetError()

        Try
            Dim sboform As clsSBOForms = Nothing


            'Before Action'
            If pEvent.BeforeAction Then
                ' Before-action events go to Form_BeforeItemEvent, where setting pBubbleEvent to
                ' False can still stop the action. After-action events go to Form_ItemEvent
                ' instead.
                For Each frm As clsSBOForms In ColSboForms
                    If frm.FormUID = pFormUID Then
                        frm.Form_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
                    End If
                Next
            Else
                For Each frm As clsSBOForms In ColSboForms
                    If frm.FormUID = pFormUID Then
                        frm.Form_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    End If
                Next
            End If

        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Vente.SBOapp_ItemEvent"
            LastStackTrace = ex.StackTrace
            ShowLastError()
        End Try

    End Sub

    '*****************************************************************************************
    '*
    '* clsModuleVente.SBOapp_MenuEvent()
    '*
    '*****************************************************************************************
    Overrides Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)

        ResetError()

        Try
            ' Menu clicks are handled only after the client has processed them.
            If Not pEvent.BeforeAction Then
                Select Case pEvent.MenuUID
                    ' +++++++++++++++++++++
                    '
                    ' GRATUITES
                    '
                    ' +++++++++++++++++++++
                    Case "MG2S_SolriTix_Grt"
                        ' Each click creates and loads a separate form instance.
                        Dim frmGrts As New ModuleVente_frmGratuits
                        frmGrts.Form_Load()
                        ' Once in ColSboForms, the form receives the item and data events whose
                        ' FormUID matches its own.
                        ColSboForms.Add(frmGrts)
                End Select

            End If

        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_Vente.SBOapp_MenuEvent"
            LastStackTrace = ex.StackTrace
            ShowLastError()
        End Try

        ResetError()

    End Sub

    '*****************************************************************************************
    '*
    '* clsModuleVente.InitMenu()
    '*
    '*****************************************************************************************
    Public Overrides Sub InitMenu()
        '-> Suppression de l'entrée
        If SBOapp.Menus.Exists("MG2S_SolriTix_Grt") = True Then
            ' Removing the entry first means each call rebuilds it, and it stays absent when the
            ' flag is off. OrElse skips the GetSelect query when the parameters table does not
            ' exist.
            SBOapp.Menus.RemoveEx("MG2S_SolriTix_Grt")
        End If

        '-> Seulement si les gratuits sont installés (CheckInstall : U_GratuitesActif = Y)
        If Not SBOW.UDTExists("MG2S_DVTC_PARAMS") OrElse SBOW.GetSelect("SELECT ""U_GratuitesActif"" FROM ""@MG2S_DVTC_PARAMS""") <> "Y" Then Exit Sub

        '-> Chargement du menu (module Ventes - Clients : 2048)
        Dim MenuXML As String = ""
        ' The UniqueID below must equal the Case value in SBOapp_MenuEvent, or clicks on the entry
        ' will not open the form.
        MenuXML &= "<Application>"
        MenuXML &= "<Menus><action type=""add"">"
        MenuXML &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""2048"" String=""SolriTix : Gratuits"" Type=""1"" UniqueID=""MG2S_SolriTix_Grt""></Menu>"
        MenuXML &= "</action></Menus>"
        MenuXML &= "</Application>"
        ' The whole XML is sent in one call to add the entry under the given parent menu.
        SBOapp.LoadBatchActions(MenuXML)
    End Sub


    '*****************************************************************************************
    ' clsModuleVente ... c'est le constructeur !

    '*****************************************************************************************
    Public Sub New()
        ' The base constructor also resets the shared right-click logo path.
        MyBase.New()

        ModuleName = "Ventes (module)"

    End Sub

End Class
