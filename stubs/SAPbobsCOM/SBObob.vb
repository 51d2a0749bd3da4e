' Stand-in for SAPbobsCOM.SBObob (DI API "business object bridge"): its members are added by the callers' files.
Namespace SAPbobsCOM
    Partial Public Class SBObob
        Friend ReadOnly Comp As Company

        Friend Sub New(ByVal pComp As Company)
            Comp = pComp
        End Sub
    End Class
End Namespace
