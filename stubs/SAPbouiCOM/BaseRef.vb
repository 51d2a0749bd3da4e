' Stand-in additions (SAPbouiCOM, UI API) for 006's reference-base module (clsModuleBaseReference and its forms):
' values set by the add-on's own threads (the import assistant imports on a thread of its own) are its code's.
Namespace SAPbouiCOM
    Partial Public Class Application
        ''' <summary>The thread a person acts from: the one that started the client.</summary>
        Private ReadOnly _PersonThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId

        ''' <summary>A value set now (DataTable.SetValue, EditText.Value) is a person's: outside of the add-ons' event
        ''' handlers and on the thread that started the client, not on a thread of an add-on.</summary>
        Friend Function ByAPerson() As Boolean
            Return InHandlers = 0 AndAlso Threading.Thread.CurrentThread.ManagedThreadId = _PersonThread
        End Function
    End Class
End Namespace
