' Stand-in members of the maker's MG2S_SBOClass.SBOTools that 003_QualeLia calls beyond the stand-in's core:
' user table and field checks, form lookup, the transaction of the client's company (SBOcomp), and the menu
' helpers SBOTools.UI.Menus.Add/Enable on a menu collection (such as a form's context menu).
Namespace MG2S_SBOClass
    Partial Public Module SBOTools
        ''' <summary>True when the user table (name without "@") exists in the company.</summary>
        Public Function UDTExists(ByVal pTableName As String) As Boolean
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT 1 FROM OUTB WHERE ""TableName""=@p0", pTableName.TrimStart("@"c))
            Return Not rs.EoF
        End Function

        ''' <summary>True when the user field (alias without "U_") exists on the table (a user table named without "@").</summary>
        Public Function UDFExists(ByVal pTableName As String, ByVal pFieldName As String) As Boolean
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT 1 FROM CUFD WHERE (""TableID""=@p0 OR ""TableID""='@' || @p0) AND ""AliasID""=@p1", pTableName.TrimStart("@"c), pFieldName)
            Return Not rs.EoF
        End Function

        ''' <summary>True when a form with this UID is open in the client.</summary>
        Public Function FormExists(ByVal pFormUID As String) As Boolean
            For i As Integer = 0 To SBOapp.Forms.Count - 1
                If SBOapp.Forms.Item(i).UniqueID = pFormUID Then Return True
            Next
            Return False
        End Function

        Public Sub StartTransaction()
            SBOcomp.StartTransaction()
        End Sub

        Public Sub EndTransaction(ByVal pEndType As SAPbobsCOM.BoWfTransOpt)
            SBOcomp.EndTransaction(pEndType)
        End Sub

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return SBOcomp.InTransaction
            End Get
        End Property

        Partial Public Class UI
            Public Class Menus
                ''' <summary>Adds an entry to a menu collection; with pSkipIfExists, an entry already there is kept.</summary>
                Public Shared Sub Add(ByVal pMenus As SAPbouiCOM.Menus, ByVal pUID As String, ByVal pCaption As String, ByVal pType As SAPbouiCOM.BoMenuType, ByVal pPosition As Integer, Optional ByVal pSkipIfExists As Boolean = True, Optional ByVal pEnabled As Boolean = True)
                    If pMenus.Exists(pUID) Then
                        If pSkipIfExists Then Return
                        pMenus.RemoveEx(pUID)
                    End If
                    pMenus.Add(pUID, pCaption, pType, pPosition).Enabled = pEnabled
                End Sub

                ''' <summary>Enables or disables an entry of a menu collection, when it is there.</summary>
                Public Shared Sub Enable(ByVal pMenus As SAPbouiCOM.Menus, ByVal pUID As String, ByVal pEnabled As Boolean)
                    If pMenus.Exists(pUID) Then pMenus.Item(pUID).Enabled = pEnabled
                End Sub
            End Class
        End Class
    End Module
End Namespace
