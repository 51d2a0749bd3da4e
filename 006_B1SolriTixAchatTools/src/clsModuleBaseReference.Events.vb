' Registers a menu tree in SAP Business One and routes menu and item events to the forms it opens.
' InitMenu builds the menus as one XML batch. SBOapp_MenuEvent reacts after a click: it creates
' the matching form object, configures it, loads it and adds it to ColSboForms. SBOapp_ItemEvent
' then routes item events to the tracked forms by FormUID. A form only receives item events once
' the menu handler has added it to that shared collection.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml

Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef
Imports MG2S_ClassLib.Eventlogs
Imports MG2S_ClassLib.clsStringEx

Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType
Imports B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enStatusCode

Partial Public Class clsModuleBaseReference : Inherits clsModules

#Region "Member"

#End Region

#Region "Constructor"

    Public Sub New()
        ' Sets the display name kept by the base module class for this module.
        ModuleName = "Base Référence Articles"
    End Sub

#End Region

#Region "Function"

    ''' <summary>
    ''' Form data events are accepted and ignored; BubbleEvent is left as received, so SAP continues
    ''' its default processing.
    ''' </summary>
    Public Overrides Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Sends an item event to each tracked form whose FormUID matches pFormUID. Before-action calls
    ''' go to Form_BeforeItemEvent, where a form can set pBubbleEvent to False to cancel;
    ''' after-action calls go to Form_ItemEvent.
    ''' </summary>
    Public Overrides Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Clears earlier error state so the LastError fields describe only this event.
        ResetError()
        Try
            '-> Avant l'evenement
            If pEvent.BeforeAction = True Then
                ' The loop does not stop at the first match, so every entry sharing that FormUID
                ' receives the event.
                For Each oForm As clsSBOForms In Me.ColSboForms
                    If oForm.FormUID = pFormUID Then
                        oForm.Form_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
                    End If
                Next
            Else
                For Each oForm As clsSBOForms In Me.ColSboForms
                    If oForm.FormUID = pFormUID Then
                        oForm.Form_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    End If
                Next
            End If
        Catch ex As Exception
            ' A value of -1 marks a caught exception; message, source and stack trace are stored
            ' and then shown to the user.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = "Module_BaseRef.SBOapp_ItemEvent"
            LastStackTrace = ex.StackTrace
            ShowLastError()
        End Try
    End Sub

    ''' <summary>
    ''' Acts only after SAP has run the menu action; the before-action pass returns at once and
    ''' leaves bubbleEvent untouched.
    ''' </summary>
    Public Overrides Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)
        ' Stays Nothing for menu IDs that open no new form (add line, SQL reinstall, unknown IDs),
        ' which skips the load step below.
        Dim oForm As clsSBOForms = Nothing

        '-> Avant l'evenement
        If pEvent.BeforeAction = True Then
            Exit Sub
        Else
            '-> Apres l'evenement
            Try
                Select Case pEvent.MenuUID

                    '- Formulaire Import articles
                    Case "IXVINOR_DVT_REF_Article"
                        ' The four import entries share one wizard form class and differ only in
                        ' the ImportObjectType set on it; for example, the Articles entry sets
                        ' eArticles.
                        oForm = New ModuleBaseRef_frmAssistantImport
                        DirectCast(oForm, ModuleBaseRef_frmAssistantImport).ImportObjectType = enImportObjectType.eArticles

                        '- Formulaire Import prix special
                    Case "IXVINOR_DVT_REF_Prix"
                        oForm = New ModuleBaseRef_frmAssistantImport
                        DirectCast(oForm, ModuleBaseRef_frmAssistantImport).ImportObjectType = enImportObjectType.eBusinessPartner

                        '- Formulaire Import traduction
                    Case "IXVINOR_DVT_REF_Trad"
                        oForm = New ModuleBaseRef_frmAssistantImport
                        DirectCast(oForm, ModuleBaseRef_frmAssistantImport).ImportObjectType = enImportObjectType.eTradType

                        '- Formulaire Import Tables utilisateur
                    Case "IXVINOR_DVT_REF_TU"
                        oForm = New ModuleBaseRef_frmAssistantImport
                        DirectCast(oForm, ModuleBaseRef_frmAssistantImport).ImportObjectType = enImportObjectType.eUserTable

                        '-> Définition des recodifications
                    Case "IXVINOR_DVT_REF_RECOD"
                        oForm = New ModuleBaseRef_frmDefRecodification
                        ' Opens the recodification form with an empty recoding name.
                        DirectCast(oForm, ModuleBaseRef_frmDefRecodification).RecodName = ""

                        '- Formulaire Menu maintenance
                    Case "IXVINOR_DVT_REF_MAINT"
                        oForm = New ModuleBaseRef_frmAssistantCreation

                        '-> Ajouter une ligne
                    Case "IXVINOR_ADD_LINE"
                        ' Forwards the add-line command to the tracked form matching the active
                        ' SAP form, so it acts on the form the user has in focus.
                        For Each oOpenForm As clsSBOForms In ColSboForms
                            If oOpenForm.FormUID = SBOapp.Forms.ActiveForm.UniqueID Then
                                oOpenForm.Form_MenuEvents(pEvent, bubbleEvent)
                            End If
                        Next
                        '- Réinstall SQL 
                    Case "IXVINOR_DVT_REF_INSTSQL"
                        ' Reinstallation runs only when the user picks the first button, "Oui",
                        ' which MessageBox reports as 1.
                        If SBOapp.MessageBox("Confirmez vous la réinstallation des procédures SQL ?", , "Oui", "Non") = 1 Then
                            ' On failure the reason is read from LastErrorDescription for the
                            ' status bar message.
                            If CheckSQLInstall(True) = True Then
                                Call SBOapp.SetStatusBarMessage("Procedures SQL ré-installées", 5)
                            Else
                                Call SBOapp.SetStatusBarMessage("Echec de la réinstallation des procédures SQL : " & LastErrorDescription, , True)
                            End If
                        End If
                End Select

                ' The form is loaded before it joins ColSboForms; from then on SBOapp_ItemEvent
                ' can route its events by FormUID.
                If oForm IsNot Nothing Then
                    oForm.Form_Load("")
                    Call ColSboForms.Add(oForm)
                End If

            Catch ex As Exception
                ' Errors here are reported in the status bar, not through the LastError fields.
                SBOTools.SetStatusBarMessage(AppName & " : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the menu tree on each call; removing an existing top entry first keeps the batch
    ''' below from adding a UniqueID that already exists.
    ''' </summary>
    Public Overrides Sub InitMenu()
        '-> Suppression de l'entête
        If SBOapp.Menus.Exists("IXVINOR_DVT_REF_MainMenu") = True Then
            SBOapp.Menus.RemoveEx("IXVINOR_DVT_REF_MainMenu")
        End If

        '-> Chargement du menu
        Dim MenuXML As String = ""
        MenuXML &= "<Application>"
        MenuXML &= "<Menus><action type=""add"">"
        ' Type 2 entries are popups that hold children and Type 1 entries are clickable items; the
        ' top entry sits under SAP menu 3072 at Position 1.
        MenuXML &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""3072"" String=""SolriTix : Base de référence"" Type=""2"" UniqueID=""IXVINOR_DVT_REF_MainMenu"" Position=""1""></Menu>"

        '- Menu import de fichier
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_MainMenu"" String=""Import de fichier"" Type=""2"" UniqueID=""IXVINOR_DVT_REF_Imp""></Menu>"
        ' Each UniqueID here must match a Case in SBOapp_MenuEvent for the click to open its form.
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_Imp"" String=""Articles"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_Article""></Menu>"
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_Imp"" String=""Prix spéciaux"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_Prix""></Menu>"
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_Imp"" String=""Traductions articles"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_Trad""></Menu>"
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_Imp"" String=""Tables utilisateur"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_TU""></Menu>"

        '- Menu maintenance base référence & table de correspondance de recodification
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_MainMenu"" String=""Maintenance de la base référence"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_MAINT""></Menu>"
        MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_MainMenu"" String=""Tables de correspondance"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_RECOD""></Menu>"

        '- Réinstallation procédures
        If IsSuperUser() = True Then
            ' The SQL reinstall item is added only for super users, so other users cannot raise
            ' its menu event from this menu.
            MenuXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_DVT_REF_MainMenu"" String=""Ré-installer les procédures SQL"" Type=""1"" UniqueID=""IXVINOR_DVT_REF_INSTSQL""></Menu>"
        End If

        MenuXML &= "</action></Menus>"
        MenuXML &= "</Application>"
        ' All entries are added in a single batch call from the XML string.
        SBOapp.LoadBatchActions(MenuXML)
    End Sub

#End Region

End Class
