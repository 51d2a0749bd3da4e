' Holds one line of the purchase assistant and renders it as a one-row SQL SELECT of literal
' values, with one aliased column per field. Text goes through StrClean, dates through Date2SQL
' and then a datetime cast, and quantities and price through Str and then a numeric(19,6) cast.
' When clsModules.isB1HVersion is true, the query selects FROM DUMMY.
Imports MG2S_SBOClass.clsConstData
Imports sapbouiCOM
Imports MG2S_ClassLib.Objets
Imports B1_SolriTix_BaseRefLib.clsMessage


Partial Public Class ModuleAchat_frmAssistantAchat
    Inherits clsSBOForms


    ''' <summary>
    ''' One proposed purchase line. Its public fields are filled by the caller before ToReqSqlString
    ''' reads them.
    ''' </summary>
    Private Class DocumentLine
        Public Type As String
        Public LineNum As String
        Public VisOrder As Integer
        Public Nom As String
        Public Fournisseur As String
        Public Groupe As String
        Public AddTo As String
        Public ItemCode As String
        Public ItemName As String
        Public WhsCode As String
        Public ValDate As Date
        Public DirecteLiv As String
        Public ShipCardCode As String
        Public ShipToCode As String
        Public Adresse As String
        Public DateLiv As Date
        Public Prix As Double
        Public Devise As String
        Public Qte As Double
        Public UQ As String
        Public unit As String
        Public UnitQte As Double

        Public Function ToReqSqlString() As String
            Dim SqlReq As String
            SqlReq = " Select '" & StrClean(Me.Fournisseur, False) & "' as ""Fournisseur"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.Nom, False) & "' as ""Nom"" "
            ' Type and LineNum are not cleaned, and ToString is called on them directly, so both
            ' must be set. A Nothing value throws here.
            SqlReq = SqlReq & " , '" & Me.Type.ToString & "' as ""ObjType"" "
            SqlReq = SqlReq & " , '" & Me.LineNum.ToString & "' as ""LineNum"" "

            'Ajouter la correction de la ligne d'acchat
            SqlReq = SqlReq & " , '" & StrClean(Me.ShipCardCode, False) & "' as ""ShipCardCode"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.ShipToCode, False) & "' as ""ShipToCode"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.DirecteLiv, False) & "' as ""DirecteLiv"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.Adresse, False) & "' as ""Adresse"" "

            ' A Group or target document that is Nothing is written as "Nouveau". An empty string
            ' is not Nothing, so it passes through unchanged.
            SqlReq = SqlReq & " , '" & StrClean(IIf(Me.Groupe Is Nothing, "Nouveau", Me.Groupe), False) & "' as ""Groupe"" "
            SqlReq = SqlReq & " , '" & StrClean(IIf(Me.AddTo Is Nothing, "Nouveau", Me.AddTo), False) & "' as ""Document"" "
            SqlReq = SqlReq & " , cast('" & Date2SQL(Me.ValDate, False, False) & "' as datetime) as ""Validation"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.ItemCode, False) & "' as ""Article"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.ItemName, False) & "' as ""Désignation"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.WhsCode, False) & "' as ""WhsCode"" "
            SqlReq = SqlReq & " , cast('" & Date2SQL(Me.DateLiv, False, False) & "' as datetime) as ""Livraison"" "
            ' Str always uses a period as the decimal separator and puts a leading space before
            ' non-negative values. For example, Str(2.5) gives " 2.5", which the cast to
            ' numeric(19,6) reads as 2.5 whatever the regional settings are.
            SqlReq = SqlReq & " , cast('" & Str(Me.Qte) & "' as numeric(19,6)) as ""Qte"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.UQ, False) & "' as ""UQCode"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.unit, False) & "' as ""Unit"" "
            SqlReq = SqlReq & " , cast('" & Str(Me.UnitQte) & "' as numeric(19,6)) as ""UnitQte"" "
            SqlReq = SqlReq & " , cast('" & Str(Me.Prix) & "' as numeric(19,6)) as ""Prix"" "
            SqlReq = SqlReq & " , '" & StrClean(Me.Devise, False) & "' as ""Devise"" "
            ' VisOrder is written without quotes, so the column stays numeric.
            SqlReq = SqlReq & " , " & ValClean(Me.VisOrder, False, True) & " as ""VisOrder"" "
            ' This branch adds the DUMMY single-row table as the FROM clause. Without it, the
            ' query has no FROM clause.
            If clsModules.isB1HVersion Then
                SqlReq = SqlReq & "FROM DUMMY "
            End If
            ToReqSqlString = SqlReq
        End Function
    End Class

End Class
