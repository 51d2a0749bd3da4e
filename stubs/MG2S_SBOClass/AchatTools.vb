' Stand-in for the maker's MG2S_SBOClass.SBOTools members that 001_B1SolriTixBaseRefLib and
' 006_B1SolriTixAchatTools call beyond the stand-in's core. Written from those callers.
Imports MG2S_ClassLib.Objets
Namespace MG2S_SBOClass
    Partial Public Module SBOTools

        ''' <summary>A date text read in the user's date format, else as yyyyMMdd; an error when it is neither.</summary>
        Public Function DStr2Date(ByVal pDate As String) As Date
            Dim d As Date
            If Date.TryParse(pDate, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.ParseExact(pDate, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Runs a statement on the company.</summary>
        Public Sub SQLExec(ByVal pSQL As String, Optional ByVal pComp As SAPbobsCOM.Company = Nothing)
            Dim rs As SAPbobsCOM.Recordset = If(pComp, SBOcomp).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL)
        End Sub

        ''' <summary>An open ADO.NET connection to the company's SQL Server database (SQL Server only).</summary>
        Public Function GetSQLDataConnexion() As System.Data.SqlClient.SqlConnection
            Dim cn As New System.Data.SqlClient.SqlConnection("Server=" & SBOcomp.Server & ";Database=" & SBOcomp.CompanyDB & ";User Id=" & SBOcomp.DbUserName & ";Password=" & SBOcomp.DbPassword)
            cn.Open()
            Return cn
        End Function

        Public Enum iDebugLevel
            DEBUG_NONE = 0
            DEBUG_LOW = 1
            DEBUG_MEDIUM = 2
            DEBUG_HIGH = 3
        End Enum

        Public Enum Sql_Object_Type
            Table = 0
            View = 1
            Procedure = 2
            Function_ = 3
        End Enum

        ''' <summary>Writes a line to the add-on's log (the console here), with its level (MsgType or iDebugLevel).</summary>
        Public Sub AddLog(ByVal pMessage As String, Optional ByVal pLevel As Integer = 0)
            Console.WriteLine("[" & AppName & " log " & pLevel & "] " & pMessage)
        End Sub

        Public Sub StatusBarSetText(ByVal pMessage As String, Optional ByVal pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pType As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            SBOapp.StatusBar.SetText(pMessage, pTime, pType)
        End Sub

        Private Function Select1(ByVal pSQL As String, ParamArray pValues As Object()) As Boolean
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL, pValues)
            Return Not rs.EoF
        End Function

        ''' <summary>Whether a view, table, procedure or function of that name is in the company database (the
        ''' stand-in's SQLite file keeps functions and procedures in SQLSCRIPT_OBJECTS).</summary>
        Public Function SQL_ObjectExist(ByVal pName As String, Optional ByVal pType As Sql_Object_Type = Sql_Object_Type.Function_) As Boolean
            Select Case pType
                Case Sql_Object_Type.View : Return Select1("SELECT 1 FROM sqlite_master WHERE type='view' AND name=@p0", pName)
                Case Sql_Object_Type.Table : Return Select1("SELECT 1 FROM sqlite_master WHERE type='table' AND name=@p0", pName)
            End Select
            Return Select1("SELECT 1 FROM SQLSCRIPT_OBJECTS WHERE Name=@p0 AND Type=@p1", pName, If(pType = Sql_Object_Type.Procedure, "PROCEDURE", "FUNCTION"))
        End Function

        Private Function CufdTable(ByVal pTable As String) As String
            Return If(pTable.StartsWith("@") OrElse Select1("SELECT 1 FROM OUTB WHERE ""TableName""=@p0", pTable), "@" & pTable.TrimStart("@"c), pTable)
        End Function

        Public Function GetUDFDescription(ByVal pTable As String, ByVal pField As String) As String
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT ""Descr"" FROM CUFD WHERE ""TableID""=@p0 AND ""AliasID""=@p1", CufdTable(pTable), pField)
            Return If(rs.EoF, "", rs.Fields.Item(0).Value.ToString)
        End Function

        ''' <summary>Changes the description of a user field. 0 when done.</summary>
        Public Function RenameUDF(ByVal pTable As String, ByVal pField As String, ByVal pDescription As String) As Integer
            Exec("UPDATE CUFD SET ""Descr""=@p0 WHERE ""TableID""=@p1 AND ""AliasID""=@p2", pDescription, CufdTable(pTable), pField)
            Return 0
        End Function

        Private Function IndexName(ByVal pTable As String, ByVal pIndex As String) As String
            Return pTable.TrimStart("@"c) & "_" & pIndex
        End Function

        Public Function IndexExists(ByVal pTable As String, ByVal pIndex As String) As Boolean
            Return Select1("SELECT 1 FROM sqlite_master WHERE type='index' AND name=@p0", IndexName(pTable, pIndex))
        End Function

        ''' <summary>Creates index pIndex on the user fields pFields (comma-separated, without "U_") of pTable. 0 when
        ''' done, else -1.</summary>
        Public Function CreateIndex(ByVal pTable As String, ByVal pIndex As String, ByVal pFields As String, Optional ByVal pUnique As Boolean = False) As Integer
            Try
                Dim cols As New List(Of String)
                For Each f As String In pFields.Split(","c)
                    cols.Add("""U_" & f.Trim & """")
                Next
                SQLExec("CREATE " & If(pUnique, "UNIQUE ", "") & "INDEX """ & IndexName(pTable, pIndex) & """ ON """ & pTable & """ (" & String.Join(", ", cols) & ")")
                Return 0
            Catch ex As Exception
                AddLog("CreateIndex " & pTable & "." & pIndex & " : " & ex.Message, 1)
                Return -1
            End Try
        End Function

        ''' <summary>Ends the company's transaction; on a rollback with pShowMessage, pMessage goes to the status bar.</summary>
        Public Sub EndTransaction(ByVal pEndType As SAPbobsCOM.BoWfTransOpt, ByVal pShowMessage As Boolean, ByVal pTime As SAPbouiCOM.BoMessageTime, ByVal pIsError As Boolean, ByVal pMessage As String)
            SBOcomp.EndTransaction(pEndType)
            If pShowMessage AndAlso pEndType = SAPbobsCOM.BoWfTransOpt.wf_RollBack AndAlso pMessage <> "" Then SetStatusBarMessage(pMessage, pTime, pIsError)
        End Sub

        ''' <summary>A number from a text as the client shows it (either decimal separator); 0 when it is none.</summary>
        Public Function SBOVal(ByVal pText As String) As Double
            Return xVal(pText)
        End Function

        ''' <summary>Whether the connected user is a superuser.</summary>
        Public Function IsSuperUser() As Boolean
            Return Select1("SELECT 1 FROM OUSR WHERE ""USER_CODE""=@p0 AND ""SUPERUSER""='Y'", SBOcomp.UserName)
        End Function

        ''' <summary>Puts an open form at the place and size saved for its form type (see FormSaveSettings).</summary>
        Public Sub FormLoadSettings(ByVal pAppName As String, ByVal pFormUID As String, Optional ByVal pLoadPosition As Boolean = True, Optional ByVal pLoadColumns As Boolean = False, Optional ByVal pSettingsKey As String = "")
            Dim f As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
            Dim section As String = "Forms\" & f.TypeEx & pSettingsKey
            If Not pLoadPosition Then Return
            Dim v As String
            v = LocalGetSetting(pAppName, section, "left", "") : If v <> "" Then f.Left = CInt(v)
            v = LocalGetSetting(pAppName, section, "top", "") : If v <> "" Then f.Top = CInt(v)
            v = LocalGetSetting(pAppName, section, "width", "") : If v <> "" Then f.Width = CInt(v)
            v = LocalGetSetting(pAppName, section, "height", "") : If v <> "" Then f.Height = CInt(v)
        End Sub

        ''' <summary>A form's .srf XML without its comments and white space, ready for LoadBatchActions.</summary>
        Public Function CleanSRF(ByVal pXML As Xml.XmlDocument) As Xml.XmlDocument
            For Each c As Xml.XmlNode In pXML.SelectNodes("//comment()")
                c.ParentNode.RemoveChild(c)
            Next
            Return pXML
        End Function

        Public Sub ClearComboBox(ByVal pCombo As SAPbouiCOM.ComboBox)
            While pCombo.ValidValues.Count > 0
                pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
        End Sub

        ''' <summary>A person's click on a grid row (pEvent): selects it, or unselects it when it was selected.</summary>
        Public Sub SelectGridRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
            If pEvent.Row < 0 Then Return
            If pGrid.Rows.IsSelected(pEvent.Row) Then
                pGrid.Rows.SelectedRows.Remove(pEvent.Row)
            Else
                pGrid.Rows.SelectedRows.Add(pEvent.Row)
            End If
        End Sub

        ''' <summary>Gives the rows under group row pRow the selection state pSelected.</summary>
        Public Sub SelectGridRow_Recurs(ByVal pGrid As SAPbouiCOM.Grid, ByVal pRow As Integer, ByVal pSelected As Boolean)
            If pRow < 0 OrElse pGrid.Rows.IsLeaf(pRow) Then Return
            For r As Integer = pRow + 1 To pGrid.Rows.Count - 1
                If Not pGrid.Rows.IsLeaf(r) Then Exit For
                If pSelected Then pGrid.Rows.SelectedRows.Add(r) Else pGrid.Rows.SelectedRows.Remove(r)
            Next
        End Sub

        ''' <summary>The text of an address of a partner (street, block, zip code, city, country), one part a line.</summary>
        Public Function GetAddressDescription(ByVal pCardCode As String, ByVal pAddress As String, ByVal pType As SAPbobsCOM.BoAddressType) As String
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT ""Street"", ""Block"", ""ZipCode"", ""City"", ""Country"" FROM CRD1 WHERE ""CardCode""=@p0 AND ""Address""=@p1 AND ""AdresType""=@p2",
                       pCardCode, pAddress, If(pType = SAPbobsCOM.BoAddressType.bo_ShipTo, "S", "B"))
            If rs.EoF Then Return ""
            Dim parts As New List(Of String)
            For i As Integer = 0 To 4
                Dim v As String = rs.Fields.Item(i).Value.ToString.Trim
                If v <> "" Then parts.Add(v)
            Next
            Return String.Join(vbCrLf, parts)
        End Function

        ''' <summary>Attaches a formatted search to a form item (column): the query pName of category pCategory, both
        ''' created or updated. 0 when done, else -1.</summary>
        Public Function CheckFormatedSearch(ByVal pCategory As String, ByVal pName As String, ByVal pQuery As String, Optional ByVal pFormType As String = "", Optional ByVal pItemUID As String = "", Optional ByVal pColUID As String = "", Optional ByVal pRefresh As Boolean = False, Optional ByVal pForce As Boolean = False) As Integer
            Try
                Dim cat As Object = Value1("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName""=@p0", pCategory)
                If cat Is Nothing Then
                    cat = Value1("SELECT COALESCE(MAX(""CategoryId""),0)+1 FROM OQCN")
                    Exec("INSERT INTO OQCN (""CategoryId"", ""CatName"") VALUES (@p0, @p1)", cat, pCategory)
                End If
                Dim q As Object = Value1("SELECT ""IntrnalKey"" FROM OUQR WHERE ""QCategory""=@p0 AND ""QName""=@p1", cat, pName)
                If q Is Nothing Then
                    q = Value1("SELECT COALESCE(MAX(""IntrnalKey""),0)+1 FROM OUQR")
                    Exec("INSERT INTO OUQR (""IntrnalKey"", ""QCategory"", ""QName"", ""QString"") VALUES (@p0, @p1, @p2, @p3)", q, cat, pName, pQuery)
                Else
                    Exec("UPDATE OUQR SET ""QString""=@p0 WHERE ""IntrnalKey""=@p1", pQuery, q)
                End If
                If pFormType <> "" Then
                    Exec("DELETE FROM CSHS WHERE ""FormID""=@p0 AND ""ItemID""=@p1 AND ""ColID""=@p2", pFormType, pItemUID, pColUID)
                    Exec("INSERT INTO CSHS (""IndexID"", ""FormID"", ""ItemID"", ""ColID"", ""ActionT"", ""QueryId"", ""Refresh"") SELECT COALESCE(MAX(""IndexID""),0)+1, @p0, @p1, @p2, 2, @p3, @p4 FROM CSHS",
                         pFormType, pItemUID, pColUID, q, If(pRefresh, "Y", "N"))
                End If
                Return 0
            Catch ex As Exception
                AddLog("CheckFormatedSearch " & pName & " : " & ex.Message, 1)
                Return -1
            End Try
        End Function

        Private Sub Exec(ByVal pSQL As String, ParamArray pValues As Object())
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL, pValues)
        End Sub

        Private Function Value1(ByVal pSQL As String, ParamArray pValues As Object()) As Object
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(pSQL, pValues)
            Return If(rs.EoF, Nothing, rs.Fields.Item(0).Value)
        End Function

        ''' <summary>Removes from a DI object's XML (pXmlDoc, under pPath) the properties that the type pTypeName
        ''' can't set, so that the XML can be read back into an object.</summary>
        Public Sub XMLRemoveReadOnly(ByVal pXmlDoc As Xml.XmlDocument, ByVal pTypeName As String, ByVal pPath As String, ByVal pKeep As Object)
            Dim t As Type = Type.GetType(pTypeName & ",Interop.SAPbobsCOM", False, True)
            If t Is Nothing Then Return
            For Each bo As Xml.XmlNode In pXmlDoc.SelectNodes(pPath)
                For Each table As Xml.XmlNode In bo.ChildNodes
                    For Each row As Xml.XmlNode In table.ChildNodes
                        For Each field As Xml.XmlNode In New List(Of Xml.XmlNode)(row.ChildNodes.Cast(Of Xml.XmlNode))
                            Dim p As Reflection.PropertyInfo = t.GetProperty(field.Name)
                            If p IsNot Nothing AndAlso Not p.CanWrite Then row.RemoveChild(field)
                        Next
                    Next
                Next
            Next
        End Sub

        ''' <summary>The French eco-taxes of items (DEEE: electrical equipment, SORECOP: copy media): the freight
        ''' code of each tax is the OEXD row whose U_SYMETIX_TAX names it; the amount per unit of an item is its
        ''' U_SYMETIX_DEEE / U_SYMETIX_SORECOP.</summary>
        Public Class ParamsStdO1
            Public Shared Function CheckInstallDEEE() As Boolean
                Return CheckField("OEXD", "SYMETIX_TAX", "Taxe (DEEE, SORECOP)", SAPbobsCOM.BoFieldTypes.db_Alpha) Or
                       CheckField("OITM", "SYMETIX_DEEE", "Montant unitaire DEEE", SAPbobsCOM.BoFieldTypes.db_Float)
            End Function

            Public Shared Function CheckInstallSORECOP() As Boolean
                Return CheckField("OEXD", "SYMETIX_TAX", "Taxe (DEEE, SORECOP)", SAPbobsCOM.BoFieldTypes.db_Alpha) Or
                       CheckField("OITM", "SYMETIX_SORECOP", "Montant unitaire SORECOP", SAPbobsCOM.BoFieldTypes.db_Float)
            End Function

            Public Shared Function GetDEEEAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double
                Return pQuantity * CDbl(Value1("SELECT COALESCE(""U_SYMETIX_DEEE"",0) FROM OITM WHERE ""ItemCode""=@p0", pItemCode))
            End Function

            Public Shared Function GetSORECOPAmountForItm(ByVal pItemCode As String, ByVal pQuantity As Double) As Double
                Return pQuantity * CDbl(Value1("SELECT COALESCE(""U_SYMETIX_SORECOP"",0) FROM OITM WHERE ""ItemCode""=@p0", pItemCode))
            End Function

            ' Creates the user field when missing; True when created. A DI error is thrown with its text.
            Private Shared Function CheckField(ByVal pTable As String, ByVal pField As String, ByVal pDescription As String, ByVal pType As SAPbobsCOM.BoFieldTypes) As Boolean
                If UDFExists(pTable, pField) Then Return False
                Dim f As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                f.TableName = pTable
                f.Name = pField
                f.Description = pDescription
                f.Type = pType
                If pType = SAPbobsCOM.BoFieldTypes.db_Alpha Then f.Size = 10 Else f.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If f.Add() <> 0 Then Throw New Exception(pTable & "." & pField & " : " & SBOcomp.GetLastErrorDescription)
                Return True
            End Function
        End Class


        Partial Public Class DI
            ''' <summary>Adds or updates a document. 0 when done, else the DI error code (shown in the status bar
            ''' when pShowError).</summary>
            Public Class Documents
                Public Shared Function Add(ByVal pDoc As SAPbobsCOM.Documents, Optional ByVal pShowError As Boolean = True) As Integer
                    Return Done(pDoc.Add(), pShowError)
                End Function

                Public Shared Function Update(ByVal pDoc As SAPbobsCOM.Documents, Optional ByVal pShowError As Boolean = True) As Integer
                    Return Done(pDoc.Update(), pShowError)
                End Function

                Private Shared Function Done(ByVal pCode As Integer, ByVal pShowError As Boolean) As Integer
                    If pCode <> 0 AndAlso pShowError Then SetStatusBarMessage(SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Return pCode
                End Function
            End Class

            Public Class UserTables
                ''' <summary>Collects rows for a user table (columns and their SQL values, without Code and Name) and
                ''' inserts them on Flush, each under the next free numeric Code (also its Name). pBatchSize rows
                ''' push a Flush by themselves; 0 waits for Flush.</summary>
                Public Class InsertManager
                    Private ReadOnly _Table As String
                    Private ReadOnly _BatchSize As Integer
                    Private ReadOnly _Rows As New List(Of KeyValuePair(Of String, String))

                    Public Sub New(ByVal pTableName As String, Optional ByVal pBatchSize As Integer = 0)
                        _Table = pTableName
                        _BatchSize = pBatchSize
                    End Sub

                    Public Sub Push(ByVal pColumns As String, ByVal pValues As String)
                        _Rows.Add(New KeyValuePair(Of String, String)(pColumns, pValues))
                        If _BatchSize > 0 AndAlso _Rows.Count >= _BatchSize Then Flush(Nothing)
                    End Sub

                    Public Sub Flush(ByVal pRecordset As SAPbobsCOM.Recordset)
                        Dim rs As SAPbobsCOM.Recordset = If(pRecordset, SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset))
                        Dim NextCode As Integer = CInt(Val(GetSelect("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)),0)+1 FROM """ & _Table & """")))
                        For Each r As KeyValuePair(Of String, String) In _Rows
                            rs.DoQuery("INSERT INTO """ & _Table & """ (""Code"", ""Name"", " & r.Key & ") VALUES ('" & NextCode & "', '" & NextCode & "', " & r.Value & ")")
                            NextCode += 1
                        Next
                        _Rows.Clear()
                    End Sub
                End Class
            End Class
        End Class
        Partial Public Class UI

            ''' <summary>A form's DataTable filled from a query, with the columns named in SpecificColFormat given
            ''' that type (quantity, price, amount...) instead of the one read from the query.</summary>
            Public Class DataTable
                Private ReadOnly _DataTable As SAPbouiCOM.DataTable
                Public ReadOnly SpecificColFormat As New Dictionary(Of String, SAPbouiCOM.BoFieldsType)

                Public Sub New(ByVal pDataTable As SAPbouiCOM.DataTable)
                    _DataTable = pDataTable
                End Sub

                Public Sub ExecuteQuery(ByVal pSQL As String, Optional ByVal pComp As SAPbobsCOM.Company = Nothing)
                    Dim rs As SAPbobsCOM.Recordset = If(pComp, SBOcomp).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery(pSQL)
                    _DataTable.Clear()
                    For i As Integer = 0 To rs.Fields.Count - 1
                        Dim f As SAPbobsCOM.Field = rs.Fields.Item(i)
                        Dim t As SAPbouiCOM.BoFieldsType
                        If SpecificColFormat.ContainsKey(f.Name) Then
                            t = SpecificColFormat(f.Name)
                        Else
                            Select Case f.Type
                                Case SAPbobsCOM.BoFieldTypes.db_Numeric : t = SAPbouiCOM.BoFieldsType.ft_Integer
                                Case SAPbobsCOM.BoFieldTypes.db_Float : t = SAPbouiCOM.BoFieldsType.ft_Float
                                Case SAPbobsCOM.BoFieldTypes.db_Date : t = SAPbouiCOM.BoFieldsType.ft_Date
                                Case SAPbobsCOM.BoFieldTypes.db_Memo : t = SAPbouiCOM.BoFieldsType.ft_Text
                                Case Else : t = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            End Select
                        End If
                        _DataTable.Columns.Add(f.Name, t)
                    Next
                    Dim r As Integer = 0
                    While Not rs.EoF
                        _DataTable.Rows.Add(1)
                        For i As Integer = 0 To rs.Fields.Count - 1
                            _DataTable.SetValue(i, r, rs.Fields.Item(i).Value)
                        Next
                        r += 1
                        rs.MoveNext()
                    End While
                End Sub
            End Class

            Public Class ComboBox
                ''' <summary>Replaces the valid values of a combo box with the rows of a query (value, description;
                ''' a one-column query gives the value as description), after an empty one when pWithEmpty.</summary>
                Public Shared Sub LoadValidValuesByInLine(ByVal pCombo As SAPbouiCOM.ComboBox, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    While pCombo.ValidValues.Count > 0
                        pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                    End While
                    FillValidValues(pCombo.ValidValues, pSQL, pWithEmpty)
                End Sub

                ''' <summary>The same for the combo box pItemUID of form pFormUID.</summary>
                Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    LoadValidValuesByInLine(SBOapp.Forms.Item(pFormUID).Items.Item(pItemUID).Specific, pSQL, pWithEmpty)
                End Sub
            End Class

            Public Class Grid
                ''' <summary>Replaces the valid values of a combo box column of a grid with the rows of a query.</summary>
                Public Shared Sub LoadValidValuesByInLine(ByVal pColumn As SAPbouiCOM.ComboBoxColumn, ByVal pSQL As String, Optional ByVal pWithEmpty As Boolean = False)
                    While pColumn.ValidValues.Count > 0
                        pColumn.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                    End While
                    FillValidValues(pColumn.ValidValues, pSQL, pWithEmpty)
                End Sub
            End Class

            Private Shared Sub FillValidValues(ByVal pValues As SAPbouiCOM.ValidValues, ByVal pSQL As String, ByVal pWithEmpty As Boolean)
                If pWithEmpty Then pValues.Add("", "")
                Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs.DoQuery(pSQL)
                While Not rs.EoF
                    Dim v As String = rs.Fields.Item(0).Value.ToString
                    If pValues.Item(v) Is Nothing Then pValues.Add(v, If(rs.Fields.Count > 1, rs.Fields.Item(1).Value.ToString, v))
                    rs.MoveNext()
                End While
            End Sub
        End Class
    End Module
End Namespace
