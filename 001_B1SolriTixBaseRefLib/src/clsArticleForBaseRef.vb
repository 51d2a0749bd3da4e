' Turns imported file rows into item data for a reference base of user tables (@MG2S_DVT_OITM with
' its ITM1 price lines and ITM10 intrastat lines) and, on request, into SAPbobsCOM Items records.
' Each SetMapps call registers one target column and fills the shared ListOfTrancodedColumns,
' ListOfTrancodedColumnTypes and ListOfTrancodedRows, keyed by column key and file line number.
' TranscoddedLoad copies those rows through a temporary table into a container that carries
' #RowNum. ImportToSAP hands each #RowNum back to ImportRowNumber, which writes the reference
' tables and optionally the ERP item in one DI transaction. ImportFromBaseRef fills an Items
' object back from the reference row.
Imports MG2S_ClassLib.Objets
Imports System.Reflection
Imports MG2S_SBOClass
Imports System.Text
Imports System.Runtime.InteropServices
Public Class clsArticleForBaseRef
    Inherits clsObjectForBaseRef

    ''' <summary>
    ''' Cache from writable IItems property names to their .NET type names, such as System.String or
    ''' SAPbobsCOM.BoYesNoEnum. It is built by reflection on the first plain OITM mapping in
    ''' SetMapps and reused for every later column.
    ''' </summary>
    Private ListOfPropertiesOITM As New Hashtable
    ''' <summary>
    ''' Same cache for IItemIntrastatExtension. It is keyed by property name without the "10."
    ''' prefix that target fields of this kind carry.
    ''' </summary>
    Private ListOfPropertiesITM10 As New Hashtable
    Private PriceListLineCorrespondance As New Hashtable
    Private PropCorrespFieldOITM As New Hashtable
    Private PropCorrespFieldITM10 As New Hashtable

    ''' <summary>
    ''' Only forwards the application name, DI company, ADO connection and status-bar callback to
    ''' the base constructor.
    ''' </summary>
    Public Sub New(ByVal pAppName As String,
                    ByRef pComp As SAPbobsCOM.Company,
                    ByRef pAdocn As ADODB.Connection,
                    ByVal pSetStatusBar As clsObjectForBaseRef.dlg_SetStatusBar)

        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)

    End Sub
    ''' <summary>
    ''' Registers one target column and writes its converted value into each file line's transcoded
    ''' row, under the key TargetZU. The branch comes from TargetZU ("Create@SAP", "PriceList…") or
    ''' from the prefix of TargetField ("U_", "Property", "10.", otherwise a plain IItems property).
    ''' Columns, types and row entries are added with Hashtable.Add, so mapping the same TargetZU
    ''' twice throws ArgumentException.
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String,
                                    ByVal TargetField As String,
                                    ByVal SourceField As String,
                                    ByVal SourceValue As String,
                                    ByVal SourceDevise As String)
        'Mapping spéciaux : 

        If TargetZU = "Create@SAP" Then

            ' The create flag is listed under the label "Créer". TranscoddedLoad leaves it out of
            ' the generic columns and writes it into its fixed "Créer dans SAP" column instead.
            ListOfTrancodedColumns.Add(TargetZU, "Créer")
            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

            ' File lines are read as keys 0 to Count - 1 of ListOfFileRow. A missing key yields an
            ' empty row, so GetValue works on no data for that line.
            For LineNum As Integer = 0 To ListOfFileRow.Count - 1
                Dim CurrentRow As New Hashtable
                If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                ' A line without a value gets "N", so each file line receives a create flag.
                ' Uppercasing turns "y" into "Y", the exact text ImportToSAP compares against.
                If LineData Is Nothing Then LineData = "N"
                If LineData Is Nothing Then Continue For

                Dim TrancodedRow As New Hashtable
                ' The line's row is taken out and re-added after the new key goes in, because
                ' Hashtable.Add on a line number already present would throw. Every branch below
                ' repeats this pattern.
                If ListOfTrancodedRows.ContainsKey(LineNum) Then
                    TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                    ListOfTrancodedRows.Remove(LineNum)
                End If
                TrancodedRow.Add(TargetZU, LineData.ToUpper)
                ListOfTrancodedRows.Add(LineNum, TrancodedRow)

            Next
            Exit Sub
        End If


        Dim StartTime As Date = Now

        ' "-1" marks an unmapped source, and such a column is not registered at all. The create
        ' flag is handled before this test, so it is registered even when unmapped.
        If SourceField = "-1" Then Exit Sub

        ' Items is used only to read user-field definitions. SBObob serves the date parsing and
        ' the enum/valid-value conversions further down.
        Dim Items As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        Dim oSBOB As SAPbobsCOM.SBObob = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob)

        ' Price list columns. Example: TargetZU "PriceList3" with TargetField "Liste px : Tarif"
        ' gives ListCodeScan "3", ListCodeDest "Tarif" and a Double column keyed "@Price3". When a
        ' currency source exists it also gives a String column "@Cur3" labelled "Devise Tarif".
        If TargetZU.StartsWith("PriceList") Then
            Dim ListCodeScan As String = TargetZU.Replace("PriceList", "")
            Dim ListCodeDest As String = TargetField.Replace("Liste px : ", "")
            ListOfTrancodedColumns.Add("@Price" & ListCodeScan, ListCodeDest.ToString)
            ListOfTrancodedColumnTypes.Add("@Price" & ListCodeScan, GetType(Double).ToString)

            For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                Dim CurrentRow As New Hashtable
                If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                If LineData Is Nothing Then Continue For

                Dim TrancodedRow As New Hashtable
                If ListOfTrancodedRows.ContainsKey(LineNum) Then
                    TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                    ListOfTrancodedRows.Remove(LineNum)
                End If

                If TrancodedRow.Contains(TargetZU) = False Then
                    ' The text is converted by xVal and stored under the @Price key, the type that
                    ' TranscoddedLoad and ImportRowNumber expect for prices.
                    Dim NumericPrice As Double = xVal(LineData)
                    TrancodedRow.Add("@Price" & ListCodeScan, NumericPrice)
                End If
                ListOfTrancodedRows.Add(LineNum, TrancodedRow)
            Next

            ' Without a currency source only the price column exists, and ImportRowNumber then
            ' finds no "@Cur" value for this list.
            If SourceDevise = "-1" Then Exit Sub

            ListOfTrancodedColumns.Add("@Cur" & ListCodeScan, "Devise " & ListCodeDest)
            ListOfTrancodedColumnTypes.Add("@Cur" & ListCodeScan, GetType(String).ToString)
            For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                Dim CurrentRow As New Hashtable
                If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                Dim LineData As String
                ' A currency written as "Dflt : EUR" applies the text after the prefix to every
                ' line. Otherwise SourceDevise is a file column index read with Integer.Parse, so
                ' non-numeric text throws FormatException. A line lacking that column gets no
                ' currency.
                If SourceDevise.StartsWith("Dflt : ") Then
                    LineData = SourceDevise.Replace("Dflt : ", "")
                Else
                    LineData = CurrentRow.Item(Integer.Parse(SourceDevise))
                End If

                If LineData Is Nothing Then Continue For

                Dim TrancodedRow As New Hashtable
                If ListOfTrancodedRows.ContainsKey(LineNum) Then
                    TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                    ListOfTrancodedRows.Remove(LineNum)
                End If
                If TrancodedRow.Contains(TargetZU) = False Then
                    TrancodedRow.Add("@Cur" & ListCodeScan, LineData)
                End If
                ListOfTrancodedRows.Add(LineNum, TrancodedRow)
            Next
        Else

            ' User fields take their column type from the field's DI definition: Alpha/Memo to
            ' String, Numeric to Integer, Float to Double and Date to Date. Any other field type
            ' adds no type entry.
            If TargetField.StartsWith("U_") Then
                'On traite un champ définit dans la base 
                ListOfTrancodedColumns.Add(TargetZU, TargetField)

                'Recherche du type de données : 
                Dim FieldTypeSAP As SAPbobsCOM.BoFieldTypes
                Try
                    ' Reading a field that is not defined raises an exception. It is turned into a
                    ' "ZU n'existe pas" error that stops the whole mapping.
                    FieldTypeSAP = Items.UserFields.Fields.Item(TargetField).Type

                    Select Case FieldTypeSAP
                        Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)

                        Case SAPbobsCOM.BoFieldTypes.db_Numeric
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Integer).ToString)

                        Case SAPbobsCOM.BoFieldTypes.db_Float
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Double).ToString)

                        Case SAPbobsCOM.BoFieldTypes.db_Date
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Date).ToString)

                    End Select
                Catch ex As Exception
                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La ZU n'éxiste pas.")
                End Try

                For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                    Dim CurrentRow As New Hashtable
                    If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                    Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                    If LineData Is Nothing Then Continue For

                    Dim TrancodedRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(LineNum) Then
                        TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                        ListOfTrancodedRows.Remove(LineNum)
                    End If

                    ' A key already present in the row is left untouched, so the first mapping
                    ' that filled it wins.
                    If TrancodedRow.Contains(TargetZU) = False Then
                        Select Case FieldTypeSAP
                            Case SAPbobsCOM.BoFieldTypes.db_Numeric
                                ' CInt rounds a half to the nearest even integer, so "2.5" gives 2
                                ' and "3.5" gives 4. A value outside the Integer range throws
                                ' OverflowException.
                                TrancodedRow.Add(TargetZU, CInt(xVal(LineData)))
                            Case SAPbobsCOM.BoFieldTypes.db_Float
                                TrancodedRow.Add(TargetZU, xVal(LineData))

                            Case SAPbobsCOM.BoFieldTypes.db_Date
                                ' Dates are tried twice: first with SBOTools.DStr2Date, then in
                                ' the company's own format through SBObob.Format_StringToDate.
                                ' Exceptions from both are swallowed, and Date.MinValue marks "not
                                ' parsed". A value that neither accepts throws, which stops
                                ' SetMapps with the earlier lines already filled.
                                Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                Dim DateResult As Date = Date.MinValue

                                Try
                                    DateResult = SBOTools.DStr2Date(LineData)
                                Catch ex As Exception

                                End Try
                                If DateResult = Date.MinValue Then
                                    Try
                                        rs = oSBOB.Format_StringToDate(LineData)
                                        If Not rs.EoF Then
                                            DateResult = CDate(rs.Fields.Item(0).Value)
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                                If DateResult = Date.MinValue Then
                                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & LineData & "' n'est pas une date valide.")
                                Else
                                    TrancodedRow.Add(TargetZU, DateResult)
                                End If

                            Case Else
                                TrancodedRow.Add(TargetZU, LineData)
                        End Select
                    End If
                    ListOfTrancodedRows.Add(LineNum, TrancodedRow)
                Next

            ElseIf TargetField.StartsWith("Property") Then

                ' Item properties (Property1, Property2…) are yes/no flags. They are typed with
                ' the BoYesNoEnum type name so that TranscoddedLoad treats them as enums.
                ListOfTrancodedColumns.Add(TargetZU, TargetField)
                ListOfTrancodedColumnTypes.Add(TargetZU, GetType(SAPbobsCOM.BoYesNoEnum).ToString)

                For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                    Dim CurrentRow As New Hashtable
                    If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                    Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                    If LineData Is Nothing Then Continue For

                    Dim TrancodedRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(LineNum) Then
                        TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                        ListOfTrancodedRows.Remove(LineNum)
                    End If

                    If TrancodedRow.Contains(TargetZU) = False Then
                        ' A first attempt maps an enum name to its valid value, and any failure
                        ' there leaves LineData as typed. The uppercased text then goes through
                        ' ConvertValidValueToEnumValue, and a failure there becomes a "n'est pas
                        ' valide" error.
                        Try
                            Dim r As String = System.Enum.Parse(GetType(SAPbobsCOM.BoYesNoEnum), LineData, True)
                            LineData = oSBOB.ConvertEnumValueToValidValue("BoYesNoEnum", CInt(r))
                        Catch ex As Exception

                        End Try
                        Try
                            TrancodedRow.Add(TargetZU, oSBOB.ConvertValidValueToEnumValue("BoYesNoEnum", LineData.ToUpper))
                        Catch ex As Exception
                            Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & LineData & " n'est pas valide.")
                        End Try
                    End If
                    ListOfTrancodedRows.Add(LineNum, TrancodedRow)
                Next

            ElseIf TargetField.StartsWith("10.") Then
                'Champ de la table ITM10 : 

                If ListOfPropertiesITM10.Count = 0 Then
                    ' Built once from every writable property of IItemIntrastatExtension except
                    ' Properties. It keeps .NET-typed properties and SAPbobsCOM types whose name
                    ' starts with "Bo" or ends with "Enum". Example: System.String and
                    ' SAPbobsCOM.BoYesNoEnum are kept, while a sub-object type such as
                    ' SAPbobsCOM.UserFields is skipped.
                    Dim ItmTypeOfItems As Type = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)

                    Dim ItmProp As PropertyInfo
                    For Each ItmProp In ItmTypeOfItems.GetInterface("IItemIntrastatExtension").GetProperties
                        If ItmProp.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                            Not ItmProp.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                            ItmProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length).EndsWith("Enum") = False Then Continue For

                        If ItmProp.CanWrite And ItmProp.Name <> "Properties" Then
                            ListOfPropertiesITM10.Add(ItmProp.Name, ItmProp.PropertyType.ToString)
                        End If
                    Next
                End If

                ' A TargetField of "10.X" is looked up as "X". The type name stored here drives
                ' both the conversion below and the SQL column type in TranscoddedLoad.
                Dim CurrentFieldType As String = ListOfPropertiesITM10.Item(TargetField.Substring(3))
                ListOfTrancodedColumnTypes.Add(TargetZU, CurrentFieldType)
                ListOfTrancodedColumns.Add(TargetZU, TargetField)

                For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                    Dim CurrentRow As New Hashtable
                    If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                    Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                    If LineData Is Nothing Then Continue For

                    Dim TrancodedRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(LineNum) Then
                        TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                        ListOfTrancodedRows.Remove(LineNum)
                    End If

                    If TrancodedRow.Contains(TargetZU) = False Then
                        Try
                            ' The case values are .NET type names: System.Int32, System.Double,
                            ' System.String and System.DateTime. Anything else is treated as an
                            ' SAPbobsCOM enum.
                            Select Case CurrentFieldType
                                Case GetType(Integer).ToString
                                    TrancodedRow.Add(TargetZU, CInt(xVal(LineData)))
                                Case GetType(Double).ToString
                                    TrancodedRow.Add(TargetZU, xVal(LineData))
                                Case GetType(String).ToString
                                    TrancodedRow.Add(TargetZU, LineData)

                                Case GetType(Date).ToString
                                    Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Dim DateResult As Date = Date.MinValue
                                    Try
                                        DateResult = SBOTools.DStr2Date(LineData)
                                    Catch ex As Exception

                                    End Try
                                    If DateResult = Date.MinValue Then
                                        Try
                                            rs = oSBOB.Format_StringToDate(LineData)
                                            If Not rs.EoF Then
                                                DateResult = CDate(rs.Fields.Item(0).Value)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    If DateResult = Date.MinValue Then
                                        Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & LineData & "' n'est pas une date valide.")
                                    Else
                                        TrancodedRow.Add(TargetZU, DateResult)
                                    End If

                                ' If the text equals an enum name regardless of case, it is parsed
                                ' to its number and turned into the valid value. Otherwise the
                                ' text is taken as a valid value already. In both cases the
                                ' uppercased, trimmed text is converted back using the enum name
                                ' without "SAPbobsCOM.", for example "BoYesNoEnum".
                                Case Else
                                    Try
                                        Dim ItmTmp2 As Type = Type.GetType(CurrentFieldType & ",Interop.SAPbobsCOM", False, True)
                                        For j As Integer = 0 To System.Enum.GetNames(ItmTmp2).Length - 1
                                            If System.Enum.GetNames(ItmTmp2)(j).ToUpper = LineData.ToUpper Then
                                                GoTo Itm10EnumFound
                                            End If
                                        Next
                                        GoTo Itm10EnumConvert
Itm10EnumFound:
                                        Dim EnumResult As Integer = System.Enum.Parse(ItmTmp2, LineData, True)
                                        LineData = oSBOB.ConvertEnumValueToValidValue(CurrentFieldType.Replace("SAPbobsCOM.", ""), EnumResult)
                                    Catch ex As Exception
                                    End Try
Itm10EnumConvert:
                                    TrancodedRow.Add(TargetZU, oSBOB.ConvertValidValueToEnumValue(CurrentFieldType.Replace("SAPbobsCOM.", ""), LineData.ToUpper.Trim))
                            End Select

                        Catch ex As Exception
                            ' Any conversion failure on this line, an unparsable date included, is
                            ' reported under one message that names the field and the value.
                            Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & LineData & " n'est pas valide.")
                        End Try

                    End If
                    ListOfTrancodedRows.Add(LineNum, TrancodedRow)
                Next

            Else
                'Champ de la table OITM : 
                If ListOfPropertiesOITM.Count = 0 Then
                    ' Same reflection cache as for ITM10, but built over IItems and keyed by the
                    ' full TargetField.
                    Dim ItmTypeOfItems As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)

                    Dim ItmProp As PropertyInfo
                    For Each ItmProp In ItmTypeOfItems.GetInterface("IItems").GetProperties
                        If ItmProp.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                            Not ItmProp.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                            ItmProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length).EndsWith("Enum") = False Then Continue For

                        If ItmProp.CanWrite And ItmProp.Name <> "Properties" Then
                            ListOfPropertiesOITM.Add(ItmProp.Name, ItmProp.PropertyType.ToString)
                        End If
                    Next
                End If

                ' TargetField has to be a property name found by the reflection scan. The type
                ' string recorded here is what the later Select Case blocks compare against.
                Dim CurrentFieldType As String = ListOfPropertiesOITM.Item(TargetField)
                ListOfTrancodedColumnTypes.Add(TargetZU, CurrentFieldType)
                ListOfTrancodedColumns.Add(TargetZU, TargetField)

                For LineNum As Integer = 0 To ListOfFileRow.Count - 1

                    Dim CurrentRow As New Hashtable
                    If ListOfFileRow.ContainsKey(LineNum) Then CurrentRow = CType(ListOfFileRow.Item(LineNum), Hashtable)

                    Dim LineData As String = GetValue(SourceField, SourceValue, CurrentRow)
                    If LineData Is Nothing Then Continue For

                    Dim TrancodedRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(LineNum) Then
                        TrancodedRow = CType(ListOfTrancodedRows.Item(LineNum), Hashtable)
                        ListOfTrancodedRows.Remove(LineNum)
                    End If

                    If TrancodedRow.Contains(TargetZU) = False Then
                        Try
                            Select Case CurrentFieldType
                                Case GetType(Integer).ToString
                                    TrancodedRow.Add(TargetZU, CInt(xVal(LineData)))
                                Case GetType(Double).ToString
                                    TrancodedRow.Add(TargetZU, xVal(LineData))
                                Case GetType(String).ToString
                                    TrancodedRow.Add(TargetZU, LineData)

                                Case GetType(Date).ToString
                                    Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Dim DateResult As Date = Date.MinValue
                                    Try
                                        DateResult = SBOTools.DStr2Date(LineData)
                                    Catch ex As Exception

                                    End Try
                                    If DateResult = Date.MinValue Then
                                        Try
                                            rs = oSBOB.Format_StringToDate(LineData)
                                            If Not rs.EoF Then
                                                DateResult = CDate(rs.Fields.Item(0).Value)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    If DateResult = Date.MinValue Then
                                        Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & LineData & "' n'est pas une date valide.")
                                    Else
                                        TrancodedRow.Add(TargetZU, DateResult)
                                    End If

                                ' Enum handling is the same as in the ITM10 branch above.
                                Case Else
                                    Try
                                        Dim ItmTmp2 As Type = Type.GetType(CurrentFieldType & ",Interop.SAPbobsCOM", False, True)
                                        For j As Integer = 0 To System.Enum.GetNames(ItmTmp2).Length - 1
                                            If System.Enum.GetNames(ItmTmp2)(j).ToUpper = LineData.ToUpper Then
                                                GoTo OitmEnumFound
                                            End If
                                        Next
                                        GoTo OitmEnumConvert
OitmEnumFound:
                                        Dim EnumResult As Integer = System.Enum.Parse(ItmTmp2, LineData, True)
                                        LineData = oSBOB.ConvertEnumValueToValidValue(CurrentFieldType.Replace("SAPbobsCOM.", ""), EnumResult)
                                    Catch ex As Exception
                                    End Try
OitmEnumConvert:
                                    TrancodedRow.Add(TargetZU, oSBOB.ConvertValidValueToEnumValue(CurrentFieldType.Replace("SAPbobsCOM.", ""), LineData.ToUpper.Trim))
                            End Select

                        Catch ex As Exception
                            Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & LineData & " n'est pas valide.")
                        End Try

                    End If
                    ListOfTrancodedRows.Add(LineNum, TrancodedRow)
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the transcoded rows into a temporary table and loads the container from it. The table
    ''' holds #RowNum, "Créer dans SAP" and one column per mapped target field. Rows go in through
    ''' SqlBulkCopy from a DataTable, or through INSERT … SELECT … FROM DUMMY batches when
    ''' isB1HVersion is true. Returns True once the container is loaded; otherwise the message is
    ''' left in LastImportErrors.
    ''' </summary>
    Public Overrides Function TranscoddedLoad(ByRef pContainer As Object, Optional ByVal pWithProceedInfo As Boolean = False) As Boolean
        Dim LoadTransactionTable As New Text.StringBuilder("")
        Dim TransactionOK As Boolean = True

        Dim oSBOB As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        ' The table name is TMP_TRANS_ followed by the current time in yyyyMMddHHmmss form, so the
        ' name only changes from one second to the next.
        Dim LoadDBTable As String = "TMP_TRANS_" & Format(Now, "yyyyMMddHHmmss")
        Dim BenchTime As Date = Now

        Dim MyDtTable As New DataTable
        Dim LoadDatasource As Boolean
        Dim TableCreated As Boolean = False

        Try

            'ON CREE la table temporaires dans le DB
            LoadTransactionTable = New Text.StringBuilder("")
            ' The CREATE statement is built column by column, and its closing parenthesis is added
            ' when it is executed.
            LoadTransactionTable.Append("Create table """ & LoadDBTable & """ (")

            LoadTransactionTable.Append("""#RowNum"" integer , ")
            MyDtTable.Columns.Add("#RowNum", GetType(Integer))

            ' Placeholder template for one row, where each column appears as ["key"] and is later
            ' replaced by a literal. Example with one Double column keyed Field1: SELECT
            ' ["#RowNum"], ["Créer dans SAP"],["Field1"] FROM DUMMY becomes SELECT 0, 'Y',12.5
            ' FROM DUMMY.
            Dim TmpStrField As String = " [""#RowNum""], "

            'Champ pour la création ou non de l'article : 
            LoadTransactionTable.Append("""Créer dans SAP"" Varchar(10)")
            MyDtTable.Columns.Add("Créer dans SAP", GetType(String))

            TmpStrField &= "[""Créer dans SAP""]"

            'On ajoute les champs à mettre à jour : 
            Dim FildDef As New Text.StringBuilder("Insert Into " & LoadDBTable & " (""#RowNum""")
            ' INSERT column list in the same order as the template, so each SELECT of the batches
            ' lines up with it.
            FildDef.Append(",""Créer dans SAP""")


            'On boucle sur toutes les colonnes trancodées/mappées
            For Each ZoneZU As String In ListOfTrancodedColumns.Keys
                If ZoneZU = "Create@SAP" Then Continue For

                TmpStrField &= ",[""" & ZoneZU & """]"
                ' Column names are cleaned target field names, so target fields must differ across
                ' keys. A repeated name makes DataTable.Columns.Add throw DuplicateNameException.
                FildDef.Append(",""" & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """")

                'On teste le type de propriété desirée : 
                Select Case ListOfTrancodedColumnTypes.Item(ZoneZU)

                    ' Type mapping: Int32 to Integer, Double to Numeric(19,6), String to ntext and
                    ' DateTime to DateTime. Enums and unknown types become nvarchar(100) and hold
                    ' the enum name.
                    Case GetType(Integer).ToString
                        MyDtTable.Columns.Add(ListOfTrancodedColumns.Item(ZoneZU).ToString, GetType(Integer))
                        LoadTransactionTable.Append(" , """ & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """ Integer")

                    Case GetType(Double).ToString
                        MyDtTable.Columns.Add(ListOfTrancodedColumns.Item(ZoneZU).ToString, GetType(Double))
                        LoadTransactionTable.Append(" , """ & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """ Numeric(19,6)")

                    Case GetType(String).ToString
                        MyDtTable.Columns.Add(ListOfTrancodedColumns.Item(ZoneZU).ToString, GetType(String))
                        LoadTransactionTable.Append(" , """ & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """ ntext")

                    Case GetType(Date).ToString
                        MyDtTable.Columns.Add(ListOfTrancodedColumns.Item(ZoneZU).ToString, GetType(Date))
                        LoadTransactionTable.Append(" , """ & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """ DateTime")

                    Case Else
                        MyDtTable.Columns.Add(ListOfTrancodedColumns.Item(ZoneZU).ToString, GetType(String))
                        LoadTransactionTable.Append(" , """ & StrClean(ListOfTrancodedColumns.Item(ZoneZU).ToString, False) & """ nvarchar(100)")
                End Select

            Next
            FildDef.Append(")")

            '-------------------------------------------------------
            'On lance la création de la table : 
            AdocnSBO.Execute(LoadTransactionTable.ToString & ")")
            ' TableCreated is set only after the CREATE succeeds, so the Finally block never drops
            ' a table that was not made.
            TableCreated = True
            LoadTransactionTable.Clear()

            Dim ValuesDelimiters As New System.Text.StringBuilder("")
            Dim LoadValuesCount As Integer = 0

            ' LineIndex becomes #RowNum. ImportToSAP later passes it back to ImportRowNumber as
            ' the key into ListOfTrancodedRows, so both sides rely on the same numbering.
            For LineIndex As Integer = 0 To ListOfTrancodedRows.Count - 1

                'On boucle sur toutes les lignes traduites : 
                Dim CurrentDataRow As DataRow = Nothing
                Dim FieldDef As New System.Text.StringBuilder("SELECT " & TmpStrField & " FROM DUMMY")
                Dim TrancodedRow As New Hashtable
                If ListOfTrancodedRows.ContainsKey(LineIndex) = True Then
                    TrancodedRow = CType(ListOfTrancodedRows.Item(LineIndex), Hashtable)
                End If

                ' On the DataTable path a new row is filled for each line and added at the end. On
                ' the isB1HVersion path the copied template is filled with SQL literals.
                If isB1HVersion = False Then
                    CurrentDataRow = MyDtTable.NewRow
                    CurrentDataRow.Item("#RowNum") = LineIndex
                Else
                    LoadTransactionTable.Append(vbCrLf & "Union all " & vbCrLf)
                End If

                'On boucle sur toutes les colonnes traduites : 
                For Each ZoneZU As String In ListOfTrancodedColumns.Keys
                    If ZoneZU = "Create@SAP" Then
                        If isB1HVersion Then
                            ' The create flag is written as quoted text. On the DataTable path it
                            ' goes straight into the fixed column.
                            FieldDef.Replace("[""Créer dans SAP""]", "'" & StrClean(TrancodedRow.Item(ZoneZU).ToString, False) & "'")
                        Else
                            CurrentDataRow.Item("Créer dans SAP") = TrancodedRow.Item(ZoneZU)
                        End If
                        Continue For
                    End If

                    If TrancodedRow.ContainsKey(ZoneZU) Then
                        'On a des valeurs traduites : 

                        Select Case ListOfTrancodedColumnTypes.Item(ZoneZU)

                            Case GetType(Integer).ToString
                                If isB1HVersion = False Then
                                    CurrentDataRow.Item(ListOfTrancodedColumns.Item(ZoneZU)) = TrancodedRow.Item(ZoneZU)
                                Else
                                    ' Each ["key"] placeholder is replaced by a literal: integers
                                    ' with ToString, Doubles through ValClean, strings quoted
                                    ' after StrClean, dates quoted through Date2SQL.
                                    FieldDef.Replace("[""" & ZoneZU & """]", TrancodedRow.Item(ZoneZU).ToString)
                                End If

                            Case GetType(Double).ToString
                                If isB1HVersion = False Then
                                    CurrentDataRow.Item(ListOfTrancodedColumns.Item(ZoneZU)) = TrancodedRow.Item(ZoneZU)
                                Else
                                    FieldDef.Replace("[""" & ZoneZU & """]", ValClean(TrancodedRow.Item(ZoneZU), False, True))
                                End If

                            Case GetType(String).ToString
                                If isB1HVersion = False Then
                                    CurrentDataRow.Item(ListOfTrancodedColumns.Item(ZoneZU)) = TrancodedRow.Item(ZoneZU)
                                Else
                                    FieldDef.Replace("[""" & ZoneZU & """]", "'" & StrClean(CType(TrancodedRow.Item(ZoneZU), String), False) & "'")
                                End If

                            Case GetType(Date).ToString
                                If isB1HVersion = False Then
                                    CurrentDataRow.Item(ListOfTrancodedColumns.Item(ZoneZU)) = TrancodedRow.Item(ZoneZU)
                                Else
                                    FieldDef.Replace("[""" & ZoneZU & """]", "'" & Date2SQL(CDate(TrancodedRow.Item(ZoneZU)), False, False) & "'")
                                End If

                            ' Enum columns store the enum name, parsed from the stored value's
                            ' text into the SAPbobsCOM type recorded for the column. When parsing
                            ' fails, the SQL path writes null and the DataRow cell stays DBNull.
                            Case Else
                                '------------------------------------------------------------
                                'Tests pour les champs de type Enumération d'objets Company :
                                '------------------------------------------------------------
                                Dim MyType As Type
                                Dim EnumResult As Object
                                Try
                                    MyType = Type.GetType(ListOfTrancodedColumnTypes.Item(ZoneZU).ToString & ",Interop.SAPbobsCOM", False, True)
                                    EnumResult = System.Enum.Parse(MyType, CType(TrancodedRow.Item(ZoneZU), String), True)
                                    If isB1HVersion = False Then
                                        CurrentDataRow.Item(ListOfTrancodedColumns.Item(ZoneZU)) = EnumResult.ToString
                                    Else
                                        FieldDef.Replace("[""" & ZoneZU & """]", "'" & StrClean(EnumResult.ToString, False) & "'")
                                    End If
                                Catch ex As Exception
                                    'Cas non prévu, on met nulll : 
                                    If isB1HVersion Then
                                        FieldDef.Replace("[""" & ZoneZU & """]", "null")
                                    End If

                                End Try

                        End Select

                    Else
                        'Aucune valeur trouvée , on met nulll : 
                        If isB1HVersion Then
                            ' No value for this line gives the literal Null on the SQL path. On
                            ' the DataTable path the cell keeps its default DBNull.
                            FieldDef.Replace("[""" & ZoneZU & """]", "Null")
                        End If

                    End If

                Next

                If isB1HVersion Then
                    FieldDef.Replace("[""#RowNum""]", LineIndex.ToString)
                    ' This only takes effect when the create placeholder is still present, that is
                    ' when no Create@SAP column was mapped. StringBuilder.Replace does nothing
                    ' once the placeholder has already been replaced.
                    FieldDef.Replace("[""Créer dans SAP""]", "'N'")
                    ' The first SELECT of a batch has no UNION ALL prefix. A batch is sent once
                    ' the count exceeds 1000, so each INSERT carries 1001 rows. For 2500 lines,
                    ' batches go out after rows 1001 and 2002, and the last 498 are sent after the
                    ' loop.
                    ValuesDelimiters.Append(IIf(LoadValuesCount > 0, " UNION ALL " & vbCrLf, "") + FieldDef.ToString)
                    LoadValuesCount += 1
                    If LoadValuesCount > 1000 Then
                        LoadValuesCount = 0
                        AdocnSBO.Execute(FildDef.ToString & ValuesDelimiters.ToString)
                        ValuesDelimiters.Clear()
                    End If
                Else
                    'Ajout de la ligne :
                    MyDtTable.Rows.Add(CurrentDataRow)
                End If

                TransactionOK = True
            Next

            If isB1HVersion AndAlso LoadValuesCount > 0 Then AdocnSBO.Execute(FildDef.ToString & ValuesDelimiters.ToString)

            '----------------------------------------------------------------------------------------------------
            'SELECT FINAL
            LoadTransactionTable = New Text.StringBuilder("Select ")

            ' These two columns start as 'Non Traité' and empty. ImportToSAP reads and overwrites
            ' "Statut Import" and writes "Détail".
            If pWithProceedInfo Then
                'Ajout du champ ProcessStatus
                LoadTransactionTable.Append("cast('Non Traité' as varchar(20)) ""Statut Import"", cast('' as varchar(8000)) ""Détail"",")
            End If

            ' Ordering by #RowNum keeps the container rows in file-line order.
            LoadTransactionTable.Append(" * from " & LoadDBTable & " ORDER BY""#RowNum""")

            '----------------------------------------------------------------------------------------------------
            If TransactionOK Then

                'On pousse les data sur le REF_TRANSACTION sur la base
                If isB1HVersion = False Then
                    ' Without ColumnMappings, SqlBulkCopy matches columns by ordinal. The
                    ' DataTable columns therefore have to follow the CREATE statement's order,
                    ' which the shared loop above keeps.
                    Dim BulkCopy As New SqlClient.SqlBulkCopy(SQLCnx)
                    BulkCopy.DestinationTableName = LoadDBTable
                    BulkCopy.WriteToServer(MyDtTable)
                End If

                'On charge ensuite le container avec les data sources
                SetStatusBar(AppName & " : Chargement des données recodifiées en mémoire effectuée " & (Now - BenchTime).TotalSeconds.ToString & " secondes", False)
                BenchTime = Now
                ' The container receives the result of the final SELECT over the staging table.
                ContainerAccessTools.ContainerExecuteQuery(pContainer, LoadTransactionTable.ToString, AdocnSBO)
                LoadDatasource = True

                SetStatusBar(AppName & " : Lecture des données effectuée mémoire en " & (Now - BenchTime).TotalSeconds.ToString & " secondes", False)
            Else
                LastImportErrors = "No Data Found"
                LoadDatasource = False
            End If

        Catch ex As Exception
            ' Any failure, the CREATE or a batch INSERT included, ends here: the message is kept
            ' and False is returned.
            LastImportErrors = ex.Message
            LoadDatasource = False
        Finally
            ' The staging table, once created, is dropped after the container has read it.
            If TransactionOK AndAlso TableCreated Then AdocnSBO.Execute("DROP TABLE " & LoadDBTable)
        End Try

        Return LoadDatasource

    End Function
    ''' <summary>
    ''' Imports one transcoded line and returns {status, "ADD" or "MAJ", detail}, where status is
    ''' "OK", "ERREUR" or "IGNORE". It resolves the code column and decides between creating and
    ''' updating the reference row. It then builds the reference SQL and, with pWithTestSBO or
    ''' pForceSAPImport, fills and adds or updates an Items object. The reference tables are written
    ''' in the same DI transaction, which is committed unless pTest is set.
    ''' </summary>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pWithTestSBO As Boolean, ByVal pTypeImport As clsObjectForBaseRef.enImportMode, ByVal pTest As Boolean, Optional ByVal pForceSAPImport As Boolean = False) As String()

        ' Defaults: empty status, action "ADD" and no detail. The action becomes "MAJ" only when
        ' the reference row already exists.
        Dim result() As String = {"", "ADD", ""}

        'On va récupérer la ligne correspondant dans la table trancodée : 
        Dim ImportErrorTrc As New MG2S_ClassLib.clsChrono(True, True)
        ' One Recordset is reused for every query of this call, so each DoQuery replaces the
        ' previous result.
        Dim Rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oItems As SAPbobsCOM.Items = Nothing

        'Champ à utiliser pour savoir si l'on crée ou mets à jour le produit : 
        Dim TypeOfImport As Integer = 1

        Try
            '-------------------------------------------------------------------
            'Ligne de la table scannée depuis le TRC_Transactions
            Dim MainRow As Hashtable = CType(ListOfTrancodedRows.Item(pRow), Hashtable)
            ' Hashtable.Item yields Nothing for an unknown line number, which is reported as a
            ' missing line.
            If MainRow Is Nothing Then
                result.SetValue("ERREUR", 0)
                result.SetValue("Ligne inéxistante", 2)
                Return result
            End If

            '-------------------------------------------------------------------
            'On vérifie si la table des prix est remplie : 
            'Table servant a remplir cette table de correspodandce des priceList : 
            If PriceListLineCorrespondance.Count = 0 Then
                ' Built once per instance by reading the list number on each price line of a fresh
                ' Items object; see PriceListLineCorrespondance.
                oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                For i As Integer = 0 To CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Count - 1
                    CType(oItems.PriceList, SAPbobsCOM.Items_Prices).SetCurrentLine(i)
                    PriceListLineCorrespondance.Add(CType(oItems.PriceList, SAPbobsCOM.Items_Prices).PriceList.ToString, i)
                Next
            End If

            '-------------------------------------------------------------------
            'Indique le cas où l'article qui est importé existe partiellement dans SAP : 
            Dim PartialyExist As Boolean = False
            Dim IsMAJ As Boolean = False
            Dim ItemCodeExists As Boolean = False
            Dim ThirdpartyCode As String = Nothing
            ' A Static local in an instance method keeps its value per instance across calls.
            ' CodeField is the alias ("Field" followed by U_UDT_ZU) of the reference column mapped
            ' to ITEMCODE, so U_UDT_ZU 5 gives "Field5". It is both the key of the code in the
            ' transcoded row and, with a U_ prefix, the code column of @MG2S_DVT_OITM.
            Static CodeField As String
            ' The last reference Code handed out by this instance. The value -1 forces a fresh
            ' read of the table maximum.
            Static LastCodeInSeq As Integer = -1

            '-------------------------------------------------------------------
            'Ici, il faudra faire un test pour savoir si l'article existe partiellement : 
            If CodeField Is Nothing Then
                ' The string concatenation operator is "||" when isB1HVersion is true and "+"
                ' otherwise.
                Rs.DoQuery("Select T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" +
                                IIf(isB1HVersion, "||", "+") +
                                "cast(T1.""U_UDT_ZU"" as varchar(10)) where Upper(T1.""U_UDT_Prop"") ='ITEMCODE'")

                ' With no ITEMCODE mapping, CodeField stays Nothing. MainRow.Item(Nothing) then
                ' throws ArgumentNullException, which the outer Catch reports as ERREUR.
                If Rs.EoF = False Then CodeField = Rs.Fields.Item(0).Value.ToString

            End If
            ThirdpartyCode = CStr(MainRow.Item(CodeField))

            If ThirdpartyCode Is Nothing OrElse ThirdpartyCode = "" Then
                result.SetValue("ERREUR", 0)
                result.SetValue("Code article non défini", 2)
                Return result
            End If

            Dim LigneA As String = ""
            Dim LigneB As String = ""
            Dim LigneE As String = ""
            Dim LigneD As String = ""
            Dim ItmPricesSratLine As New Hashtable
            Dim ResolvedBPCode As String
            Dim LastCIP As Integer

            ' Either the ERP item code or U_SYMETIX_DVT_ItemCode can match the file code, compared
            ' without regard to case.
            Rs.DoQuery("Select 1 from OITM where UPPER(""ItemCode"")=UPPER('" & StrClean(ThirdpartyCode, False) & "') OR UPPER(""U_SYMETIX_DVT_ItemCode"")=UPPER('" & StrClean(ThirdpartyCode, False) & "') ")
            ' ItemCodeExists is fixed here, before any Add, and keeps this value for the rest of
            ' the call, including the loop's second pass.
            If Rs.EoF = False Then ItemCodeExists = True

            ' Runs at most twice. The first pass (TypeOfImport = 1) builds the SQL and fills the
            ' Items object. Only if that pass called Items.Add does TypeOfImport become 2 and the
            ' loop repeat; that pass reloads the item just added, revisits only the price lines,
            ' and leaves because AddOk stays False.
            Do
                '-------------------------------------------------------------------
                'Traitement de l'article dans SAP
                '------------------------------------------------------------------------
                'On positionne l'article sur le bon item s'il existe déjà : 
                If pWithTestSBO Or pForceSAPImport Then

                    ' For a simulation or forced import, a new item is started in the first item
                    ' group by name and marked valid. PartialyExist means the Items object gets
                    ' filled below.
                    PartialyExist = True

                    oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                    oItems.ItemsGroupCode = CInt(SBOTools.GetSelect("SELECT TOP 1 ""ItmsGrpCod"" from ""OITB"" order by ""ItmsGrpNam"""))
                    oItems.Valid = SAPbobsCOM.BoYesNoEnum.tYES
                End If

                ' An item found in OITM replaces that new object, so an existing item is loaded
                ' and filled instead of a second one being built.
                Rs.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"")=UPPER('" & StrClean(ThirdpartyCode, False) & "') OR UPPER(""U_SYMETIX_DVT_ItemCode"")=UPPER('" & StrClean(ThirdpartyCode, False) & "')  ")
                If Rs.EoF = False Then
                    'L'article du tier existe déjà : 
                    oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                    If oItems.GetByKey(Rs.Fields.Item(0).Value.ToString) Then
                        PartialyExist = True

                    End If
                End If


                If PartialyExist Then
                    'Le tiers existe déjà
                    'Le champ SAP est déterminé par la correspondance code tiers/Base de Référence : 
                    If ItemCodeExists = False Then oItems.ItemCode = ThirdpartyCode
                    ' U_SYMETIX_DVT_ItemCode always receives the file code. ItemCode is set only for
                    ' an item not yet in the ERP, so the key of an existing item is never
                    ' overwritten.
                    CType(oItems.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode"), SAPbobsCOM.Field).Value = ThirdpartyCode

                End If

                '-------------------------------------------------------------------
                'On détermine ici le champ clef qui sert à savoir si l'on met à jour ou crée un article dans la Base de Référence : 
                ResolvedBPCode = ""

                ' Reference lookup on the code column, ignoring case. eCreation ignores codes
                ' already present and eModification ignores absent ones. Other modes accept both
                ' and update when the code is found.
                If TypeOfImport = 1 Then
                    Rs.DoQuery("Select ""Code"" from ""@MG2S_DVT_OITM"" where UPPER(""U_" & CodeField & """)=UPPER('" & StrClean(ThirdpartyCode, False) & "')")
                    If Rs.EoF = False Then
                        If pTypeImport = clsObjectForBaseRef.enImportMode.eCreation Then
                            result.SetValue("IGNORE", 0)
                            result.SetValue("Cette article existe déja dans la base", 2)
                            Return result
                        Else
                            result.SetValue("MAJ", 1)
                            IsMAJ = True
                            ResolvedBPCode = CStr(Rs.Fields.Item(0).Value)
                        End If

                    Else
                        If pTypeImport = clsObjectForBaseRef.enImportMode.eModification Then
                            result.SetValue("IGNORE", 0)
                            result.SetValue("Article introuvable pour mise à jour...", 2)
                            Return result
                        End If
                    End If

                    'Si on crée un nouvel article on initialise les valeurs pour le lock du nouveau PLC : 
                    If IsMAJ = False Then

                        ' For a new reference row, LigneA/LigneB hold the column and value lists,
                        ' and '@NEXTCODE' is replaced by the allocated Code once known.
                        ' LigneE/LigneD build an INSERT … SELECT for ITM10 with its own Code as
                        ' Coalesce(Max(Code),1)+1: a maximum of 7 gives 8, an empty table gives 2.
                        ' The closing parentheses and FROM are added at execution.
                        LigneA = "Insert Into ""@MG2S_DVT_OITM"" (""Code"",""Name"", ""U_" & CodeField & """ "
                        LigneB = "values ('@NEXTCODE','@NEXTCODE', '" & StrClean(CType(MainRow.Item(CodeField), String), False) & "' "

                        LigneE = "Insert Into ""@MG2S_DVT_ITM10"" (""Code"",""Name"", ""U_ParentKey"" "
                        LigneD = "SELECT CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) , '@NEXTCODE' "
                    Else
                        ' On the update path the WHERE clause is added at execution. The ITM10
                        ' statement starts with a no-op assignment so that each ", col=value"
                        ' appended later keeps the SQL valid.
                        LigneA &= " Update ""@MG2S_DVT_OITM"" set ""U_" & CodeField & """ ='" & StrClean(CType(MainRow.Item(CodeField), String), False) & "' "
                        LigneE &= " Update ""@MG2S_DVT_ITM10"" set ""U_ParentKey"" =""U_ParentKey"" "
                    End If
                End If

                '-------------------------------------------------------------------
                'On boucle sur toutes les colonnes traduites : 
                '-------------------------------------------------------------------
                For Each ColumnZU As String In MainRow.Keys

                    ' The code column already sits first in the statements.
                    If ColumnZU = CodeField Then Continue For
                    If ColumnZU = "Create@SAP" Then Continue For

                    ' Keys starting with "10." go to @MG2S_DVT_ITM10, so "10.Field3" becomes
                    ' column U_Field3.
                    If ColumnZU.StartsWith("10.") Then
                        'Champ Intrastat :
                        Dim CurCode As String = ColumnZU.Substring(3)
                        'Cas création : 
                        If TypeOfImport = 1 Then
                            LigneE &= ", "

                            Select Case ListOfTrancodedColumnTypes.Item(ColumnZU)
                                Case GetType(Date).ToString
                                    If IsMAJ = False Then
                                        LigneE &= " ""U_" & CurCode & """"
                                        ' Dates go in as 'yyyyMMdd' text and strings are quoted
                                        ' after StrClean. Other values go through Str, which uses
                                        ' a dot decimal and a leading space for non-negative
                                        ' numbers, so 12.5 becomes " 12.5".
                                        LigneD &= ", " & "'" & Format(MainRow.Item(ColumnZU), "yyyyMMdd") & "'"
                                    Else
                                        LigneE &= " ""U_" & CurCode & """" & "='" & Format(MainRow.Item(ColumnZU), "yyyyMMdd") & "' "
                                    End If

                                Case GetType(String).ToString
                                    If IsMAJ = False Then
                                        LigneE &= " ""U_" & CurCode & """"
                                        LigneD &= ", " & "'" & StrClean((MainRow.Item(ColumnZU)).ToString, False) & "'"
                                    Else
                                        LigneE &= " ""U_" & CurCode & """" & "='" & StrClean((MainRow.Item(ColumnZU)).ToString, False) & "' "
                                    End If

                                Case Else
                                    If IsMAJ = False Then
                                        LigneE &= " ""U_" & CurCode & """"
                                        LigneD &= "," & Str(MainRow.Item(ColumnZU))
                                    Else
                                        LigneE &= " ""U_" & CurCode & """" & "=" & Str(MainRow.Item(ColumnZU))
                                    End If
                            End Select

                            If PartialyExist Then
                                ' The intrastat property is named by the mapped target field
                                ' without its "10." prefix and set by reflection on
                                ' oItems.IntrastatExtension. The value must already have the
                                ' property's type, which SetMapps produced.
                                Dim MyType As Type = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
                                Dim pi As System.Reflection.PropertyInfo = MyType.GetInterface("IItemIntrastatExtension").GetProperty(ListOfTrancodedColumns.Item(ColumnZU).Substring(3))
                                pi.SetValue(oItems.IntrastatExtension, MainRow.Item(ColumnZU), Nothing)
                            End If
                        End If

                    ElseIf ColumnZU.StartsWith("@Price") Then
                        'Liste de prix : 
                        Dim PriceListNum As String = ColumnZU.Replace("@Price", "")
                        ' The currency sits under the matching "@Cur" key. With no currency
                        ' column, CStr yields Nothing and no currency is written.
                        Dim DbPrice As Double = CDbl(MainRow.Item(ColumnZU))
                        Dim DbCur As String = CStr(MainRow.Item("@Cur" & PriceListNum))


                        'Suppression
                        If TypeOfImport = 1 Then
                            ' For each price list, the parent's existing line is deleted first,
                            ' then a new one is inserted with Code Coalesce(Max(Code)+1,1): a
                            ' maximum of 41 gives 42, an empty table gives 1. Statements are keyed
                            ' by their sequence number so they replay in order, and the parent
                            ' Code is filled in later.
                            ItmPricesSratLine.Add(ItmPricesSratLine.Count, "Delete From ""@MG2S_DVT_ITM1"" where ""U_ParentKey""='@NEXTCODE' and ""U_PriceList""=" & PriceListNum & vbCrLf)
                            If DbCur Is Nothing OrElse DbCur = "" Then
                                'Insertion
                                ItmPricesSratLine.Add(ItmPricesSratLine.Count, "Insert into ""@MG2S_DVT_ITM1"" (""Code"", ""Name"", ""U_ParentKey"", ""U_PriceList"", ""U_Price"") select cast(Coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)) , cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)), '@NEXTCODE' , " & PriceListNum & " ," & Str(DbPrice) & " from ""@MG2S_DVT_ITM1"" " & vbCrLf)
                            Else
                                'Insertion
                                ItmPricesSratLine.Add(ItmPricesSratLine.Count, "Insert into ""@MG2S_DVT_ITM1"" (""Code"", ""Name"", ""U_ParentKey"", ""U_PriceList"", ""U_Price"", ""U_Currency"") select cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)) , cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)), '@NEXTCODE' , " & PriceListNum & " ," & Str(DbPrice) & ",'" & StrClean(DbCur, False) & "' from ""@MG2S_DVT_ITM1"" " & vbCrLf)
                            End If
                        End If

                        If PartialyExist Then
                            ' The line index comes from PriceListLineCorrespondance. Price and
                            ' currency are written only when that line really holds the expected
                            ' list number.
                            CType(oItems.PriceList, SAPbobsCOM.Items_Prices).SetCurrentLine(CInt(PriceListLineCorrespondance.Item(PriceListNum)))
                            If CType(oItems.PriceList, SAPbobsCOM.Items_Prices).PriceList.ToString = PriceListNum Then
                                CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Price = DbPrice
                                If DbCur IsNot Nothing AndAlso DbCur <> "" Then CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Currency = DbCur
                            End If
                        End If


                    ElseIf ColumnZU.StartsWith("@Cur") Then
                    Else
                        'Champ standard de OITM
                        If TypeOfImport = 1 Then
                            ' For plain IItems and user-field keys, the reference column is "U_"
                            ' plus the key. Values are formatted as in the ITM10 case.
                            LigneA &= ", "

                            Select Case ListOfTrancodedColumnTypes.Item(ColumnZU)
                                Case GetType(Date).ToString
                                    If IsMAJ = False Then
                                        LigneA &= " ""U_" & ColumnZU & """"
                                        LigneB &= ", " & "'" & Format(MainRow.Item(ColumnZU), "yyyyMMdd") & "'"
                                    Else
                                        LigneA &= " ""U_" & ColumnZU & """" & "='" & Format(MainRow.Item(ColumnZU), "yyyyMMdd") & "' "
                                    End If

                                Case GetType(String).ToString
                                    If IsMAJ = False Then
                                        LigneA &= " ""U_" & ColumnZU & """"
                                        LigneB &= ", " & "'" & StrClean(MainRow.Item(ColumnZU).ToString, False) & "'"
                                    Else
                                        LigneA &= " ""U_" & ColumnZU & """" & "='" & StrClean(MainRow.Item(ColumnZU).ToString, False) & "' "
                                    End If

                                Case Else
                                    If IsMAJ = False Then
                                        LigneA &= " ""U_" & ColumnZU & """"
                                        LigneB &= "," & Str(MainRow.Item(ColumnZU))
                                    Else
                                        LigneA &= " ""U_" & ColumnZU & """" & "=" & Str(MainRow.Item(ColumnZU))
                                    End If
                            End Select

                            If PartialyExist Then

                                Dim MyType As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
                                ' On the Items object the target field picks the route: PropertyN
                                ' sets Properties(N), a U_ name sets a user field, and anything
                                ' else is an IItems property set by reflection.
                                If ListOfTrancodedColumns.Item(ColumnZU).ToString.StartsWith("Property") Then

                                    Dim PrpNum As Integer = CInt(ListOfTrancodedColumns.Item(ColumnZU).ToString.Replace("Property", ""))
                                    oItems.Properties(PrpNum) = CType(MainRow.Item(ColumnZU), SAPbobsCOM.BoYesNoEnum)

                                ElseIf ListOfTrancodedColumns.Item(ColumnZU).ToString.StartsWith("U_") Then

                                    oItems.UserFields.Fields.Item(ListOfTrancodedColumns.Item(ColumnZU)).Value = MainRow.Item(ColumnZU)

                                Else

                                    ' For an item already in OITM, ItemCode and Series are not
                                    ' written, so its key and numbering series stay as they are.
                                    If (ListOfTrancodedColumns.Item(ColumnZU).ToString.ToUpper = "ITEMCODE" OrElse ListOfTrancodedColumns.Item(ColumnZU).ToString.ToUpper = "SERIES") And ItemCodeExists = True Then
                                        Continue For
                                    End If

                                    'Déclaration du bouzin 
                                    Dim piA As System.Reflection.PropertyInfo = MyType.GetInterface("IItems").GetProperty(ListOfTrancodedColumns.Item(ColumnZU))
                                    piA.SetValue(oItems, MainRow.Item(ColumnZU), Nothing)

                                End If
                            End If
                        End If
                    End If

                Next

                ' An item marked not valid is also frozen, the same rule ImportFromBaseRef
                ' applies.
                If oItems Is Nothing = False Then
                    If oItems.Valid = SAPbobsCOM.BoYesNoEnum.tNO Then
                        oItems.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
                    End If
                End If

                '-------------------------------------------------------------------
                'Insertion ou mise à jour dans la base de référence (Avec Lock)
                '--------------------------------------------------

                'On lance une transaction : 
                If TypeOfImport = 1 Then
                    ' The transaction opened in the first pass stays open through the reference
                    ' writes below. It ends in one of the later EndTransaction calls.
                    sbocomp.StartTransaction()
                End If

                Dim AddOk As Boolean = False

                ' Items.Add runs only for a new reference row, with simulation or forced import,
                ' when the code is absent from OITM. Every other case goes straight to the
                ' reference writes.
                If TypeOfImport = 1 AndAlso IsMAJ = False AndAlso (pWithTestSBO Or pForceSAPImport) AndAlso ItemCodeExists = False Then
                    LastCIP = oItems.Add
                    AddOk = True
                Else
                    LastCIP = 0
                End If

                'Test pour savoir si le code Tier existe déjà : 
                If LastCIP <> 0 Then
                    ' A non-zero DI return code rolls back and reports the DI error text.
                    If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    result.SetValue("ERREUR", 0)
                    result.SetValue(sbocomp.GetLastErrorDescription, 2)
                    Return result
                End If

                '----------------------------------------------------------------------------------
                'Après la création dans SAP, on repasse pour mettre à jour l'article : 
                If Not AddOk Then Exit Do
                TypeOfImport = 2
            Loop


            ' Items.Update runs only for an item that was in OITM when this call started.
            If ItemCodeExists Then
                LastCIP = oItems.Update
            Else
                LastCIP = 0
            End If

            'Test pour savoir s'il on doit arrêtr pcq erreur SBO : 
            If LastCIP <> 0 Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                result.SetValue("ERREUR", 0)
                result.SetValue(sbocomp.GetLastErrorDescription, 2)
                Return result
            End If


            ' For a simulation without forced import, the DI changes are rolled back and a new
            ' transaction is opened. The reference writes below therefore still end in a single
            ' commit or rollback.
            If pWithTestSBO AndAlso ItemCodeExists = False AndAlso pForceSAPImport = False Then
                'ON ROLLBACK dans le cas d'un test dans l'objectSAP : 
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                sbocomp.StartTransaction()
            End If

            '----------------------------------------------------------------------------------
            'Fin de la création de l'article dans SAP
            '----------------------------------------------------------------------------------

            Dim StartTiming As New MG2S_ClassLib.clsChrono(True, True)

            ' Code allocation: the next number, padded to eight digits, is used only if free. On
            ' first use or on a collision, the table maximum is read again. Example: last 41 with
            ' "00000042" free gives 42; if that code is taken and the maximum is 57, LastCodeInSeq
            ' becomes 58.
            If Not IsMAJ Then
                'CREATION DANS LE PLC : 

                Rs.DoQuery("Select 1 from ""@MG2S_DVT_OITM"" where ""Code""='" & (LastCodeInSeq + 1).ToString.PadLeft(8, "0") & "'")

                If LastCodeInSeq = -1 OrElse Rs.EoF = False Then
                    Rs.DoQuery("Select Max(cast(""Code"" as integer)) from ""@MG2S_DVT_OITM""")
                    If Rs.EoF = False Then
                        LastCodeInSeq = CInt(Rs.Fields.Item(0).Value + 1)
                    Else
                        LastCodeInSeq = 1
                    End If
                Else
                    LastCodeInSeq += 1
                End If

                ' LigneB gets the allocated Code and its closing parenthesis. The ITM10 insert
                ' selects from its own table so that its max-based Code applies.
                Rs.DoQuery(LigneA & ") " & LigneB.Replace("@NEXTCODE", LastCodeInSeq.ToString.PadLeft(8, "0")) & ")")
                'Insertion de la ligne vides dans le 10 : 
                Rs.DoQuery(LigneE & ") " & LigneD.Replace("@NEXTCODE", LastCodeInSeq.ToString.PadLeft(8, "0")) & " FROM ""@MG2S_DVT_ITM10""")

                ' Price statements replay in build order, with the delete before the insert for
                ' each list.
                For i As Integer = 0 To ItmPricesSratLine.Count - 1
                    Rs.DoQuery(ItmPricesSratLine.Item(i).Replace("@NEXTCODE", LastCodeInSeq.ToString.PadLeft(8, "0")))
                Next

            Else
                ' Updates address the reference row by its Code padded to eight digits. A missing
                ' ITM10 line is created first, so the following update has a row to change.
                Rs.DoQuery(LigneA & " where ""Code""='" & ResolvedBPCode.ToString.PadLeft(8, "0") & "'")
                Rs.DoQuery("SELECT 1 FROM ""@MG2S_DVT_ITM10""  where ""U_ParentKey""='" & ResolvedBPCode.ToString.PadLeft(8, "0") & "'")
                If Rs.EoF Then
                    Rs.DoQuery("INSERT INTO ""@MG2S_DVT_ITM10"" (""Code"", ""Name"",""U_ParentKey"") SELECT CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,'" & ResolvedBPCode.ToString.PadLeft(8, "0") & "' from ""@MG2S_DVT_ITM10""")
                End If
                Rs.DoQuery(LigneE & " where ""U_ParentKey""='" & ResolvedBPCode.ToString.PadLeft(8, "0") & "'")

                For i As Integer = 0 To ItmPricesSratLine.Count - 1
                    Rs.DoQuery(ItmPricesSratLine.Item(i).Replace("@NEXTCODE", ResolvedBPCode.ToString.PadLeft(8, "0")))
                Next

            End If

            ' An updated reference item absent from OITM is created in the ERP when the import is
            ' forced. A transaction is already open, so ImportFromBaseRef leaves starting and
            ' ending it to this method.
            If IsMAJ And ItemCodeExists = False And pForceSAPImport = True Then
                'Dans le cas d'un import de type MAJ, création d'un article lié : 
                LastCIP = ImportFromBaseRef(ThirdpartyCode)
                If LastCIP <> 0 Then
                    If (sbocomp.InTransaction) Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    result.SetValue("ERREUR", 0)
                    result.SetValue("Création de l'article dans SAP : " & LastImportErrors, 2)
                    Return result
                End If
            End If

            'On committe la transaction : 
            If pTest Then
                ' A test run rolls back the DI changes and the reference changes alike.
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If

            result.SetValue("OK", 0)

        Catch ex As Exception
            ' Any exception rolls back an open transaction and returns its message, with the inner
            ' exception's message in parentheses when there is one.
            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            result.SetValue("ERREUR", 0)
            If ex.InnerException IsNot Nothing Then
                result.SetValue(ex.Message & " ( " & ex.InnerException.Message & ")", 2)
            Else
                result.SetValue(ex.Message, 2)
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Import d'un article de SAP vers la base de reférence 
    ''' </summary>
    ''' <param name="pitems">Objet items si existant en mémoire, sinon Nothing</param>
    ''' <param name="ItemCode">Code Article</param>
    Public Function ImportFromBaseRef(ByVal ItemCode As String, Optional ByRef pitems As SAPbobsCOM.Items = Nothing, Optional ByRef pCreatedItemCode As String = "") As Integer
        '-------------------------------------------------------------------------
        'On obtient la connexion sur le serveur : 
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' With pitems = Nothing, a new item is filled from the reference row, added, reloaded and
        ' passed back into this method. With pitems set, only prices, Update, special prices and
        ' translations are applied, keyed on U_SYMETIX_DVT_ItemCode. Returns 0, a DI error code, or
        ' -1, and sets LastImportErrors.
        Dim oItems As SAPbobsCOM.Items
        Dim ErrorCode As Integer

        ' Per-instance flag for whether this call owns the transaction. It is set only on the
        ' outer call (pitems Nothing) and is true only if no transaction was open then. The
        ' recursive call made with pitems keeps the outer value.
        Static BpTransactionLocked As Boolean = False

        LastImportErrors = ""

        Try

            Dim key As String = ItemCode

            If pitems Is Nothing Then
                If sbocomp.InTransaction = False Then
                    'On lance une transaction : 
                    BpTransactionLocked = True
                Else
                    BpTransactionLocked = False
                End If
            End If

            'On vérifie si la table des prix est remplie : 
            'Table servant a remplir cette table de correspodandce des priceList : 
            If PriceListLineCorrespondance.Count = 0 Then
                ' Filled from a new Items object unless ImportRowNumber has already done so.
                oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                For i As Integer = 0 To CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Count - 1
                    CType(oItems.PriceList, SAPbobsCOM.Items_Prices).SetCurrentLine(i)
                    PriceListLineCorrespondance.Add(CType(oItems.PriceList, SAPbobsCOM.Items_Prices).PriceList.ToString, i)
                Next
            End If

            'On verifie les correspondances entre champs et propriétés : 
            If PropCorrespFieldOITM.Count = 0 Then
                PropCorrespFieldOITM.Clear()
                ' Each row maps a property to "U_" plus the CUFD alias, so Prop ItemCode with
                ' U_UDT_ZU 5 gives "U_Field5". The concatenation operator follows isB1HVersion.
                rs.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" +
                            IIf(isB1HVersion, "||", "+") +
                            "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                Do Until rs.EoF
                    PropCorrespFieldOITM.Add(rs.Fields.Item("Prop").Value.ToString, "U_" & rs.Fields.Item("ZU_NAME").Value.ToString)
                    rs.MoveNext()
                Loop
            End If


            'On verifie les correspondances entre champs et propriétés : 
            If PropCorrespFieldITM10.Count = 0 Then
                PropCorrespFieldITM10.Clear()
                rs.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_ITM10_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_ITM10' and T2.""AliasID""='Field'" +
                            IIf(isB1HVersion, "||", "+") +
                            "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                Do Until rs.EoF
                    PropCorrespFieldITM10.Add(rs.Fields.Item("Prop").Value.ToString, "U_" & rs.Fields.Item("ZU_NAME").Value.ToString)
                    rs.MoveNext()
                Loop
            End If

            Dim ModeExistence As Boolean = False

            Dim StartTime As Date = Now

            ' In existing-item mode, the reference key is read back from U_SYMETIX_DVT_ItemCode
            ' instead of being taken from the argument.
            If pitems Is Nothing = False Then
                oItems = pitems
                key = CType(oItems.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode").Value, String)
                ModeExistence = True
            Else
                'Création de l'objet Items
                oItems = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                ' A new item starts in the first item group by name and is valid; the reference
                ' values then override whatever they map.
                oItems.ItemsGroupCode = CInt(SBOTools.GetSelect("SELECT TOP 1 ""ItmsGrpCod"" from OITB order by ""ItmsGrpNam"""))
                oItems.Valid = SAPbobsCOM.BoYesNoEnum.tYES

            End If

            '-------------------------------------------------------------------------
            'On mets à jour le format 10 : 
            If ModeExistence = False AndAlso FlushProperties(oItems, rs, key, "OITM") Then
                'On remplit le champ du code tiers
                ItemCode = oItems.ItemCode
                ' Reached only when the OITM flush found the reference row. Otherwise ITM10 is
                ' skipped and ItemCode keeps the argument; here ItemCode has just taken the loaded
                ' code.
                FlushProperties(oItems, rs, key, "ITM10")
            End If


            '-------------------------------------------------------------------------
            'On boucle sur les prix Spéciaux : 

            Dim PriceListCode As Integer
            Dim PriceListPrice As Object
            Dim Devise As String

            ' Price lines of the reference row. A NULL price comes back as -1 and is skipped; a
            ' NULL currency comes back as 'NODATA' and leaves the line's currency unchanged.
            rs.DoQuery("Select T1.""U_PriceList"", coalesce(T1.""U_Price"",-1) ""U_Price"", coalesce(CAST(T1.""U_Currency"" as nvarchar(20)),'NODATA') ""U_Currency"" from ""@MG2S_DVT_OITM"" T0 inner join ""@MG2S_DVT_ITM1"" T1 on T1.""U_ParentKey""=T0.""Code"" where UPPER(T0.""" & PropCorrespFieldOITM.Item("ItemCode").ToString & """)=UPPER('" & StrClean(key, False) & "')")

            Do While rs.EoF = False
                PriceListCode = CType(rs.Fields.Item("U_PriceList").Value, Integer)
                PriceListPrice = rs.Fields.Item("U_Price").Value
                Devise = CType(rs.Fields.Item("U_Currency").Value, String)

                If PriceListPrice <> -1 Then

                    ' Jumps to the Items.PriceList line that holds this list number.
                    CType(oItems.PriceList, SAPbobsCOM.Items_Prices).SetCurrentLine(CInt(PriceListLineCorrespondance.Item(PriceListCode.ToString)))

                    CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Price = PriceListPrice
                    If Devise IsNot Nothing AndAlso Devise <> "NODATA" Then CType(oItems.PriceList, SAPbobsCOM.Items_Prices).Currency = Devise
                End If
                rs.MoveNext()
            Loop

            '-------------------------------------------------------------------------
            If oItems.Valid = SAPbobsCOM.BoYesNoEnum.tNO Then
                oItems.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
            End If

            '-------------------------------------------------------------------------
            If ModeExistence = False Then
                'On force ici le code tiers : 
                CType(oItems.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode"), SAPbobsCOM.Field).Value = oItems.ItemCode
                ' The item's own code is copied into U_SYMETIX_DVT_ItemCode so that later lookups by
                ' either field find it.
                If BpTransactionLocked Then sbocomp.StartTransaction()

                Try

                    ' Add runs inside the transaction started just above when this call owns it.
                    ErrorCode = oItems.Add
                    ' GetNewObjectKey returns the code the DI API assigned, which can differ from
                    ' key; that difference drives the renaming below.
                    If ErrorCode = 0 Then ItemCode = sbocomp.GetNewObjectKey
                    pCreatedItemCode = ItemCode

                    If ErrorCode <> 0 Then

                        LastImportErrors = sbocomp.GetLastErrorDescription
                        If BpTransactionLocked Then
                            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        Return sbocomp.GetLastErrorCode()

                    End If

                    ' The new item is reloaded and passed back in as pitems, so the nested call
                    ' applies prices, Update, special prices and translations. Its result becomes
                    ' this call's result.
                    If oItems.GetByKey(ItemCode) Then

                        ErrorCode = ImportFromBaseRef(ItemCode, oItems)
                        If BpTransactionLocked Then
                            If ErrorCode = 0 Then

                                'On propage la création dans la configuration !!!
                                If ItemCode.ToUpper <> key.ToUpper Then
                                    ' When the created code differs from the reference key
                                    ' (ignoring case), rows still using the old code are renamed
                                    ' in the dbDVTCName database. This covers order lines (RDR1),
                                    ' quotation lines (QUT1) and @MG2S_DVTC_LACHL. Then
                                    ' @MG2S_DVTC_LACHL in dbB1Name is renamed too. A failure on
                                    ' the first LACHL update is ignored.
                                    If isB1HVersion Then
                                        ' With isB1HVersion the connection's schema is switched to
                                        ' dbDVTCName and set back to dbB1Name afterwards. The
                                        ' Catch below also sets it back before rethrowing.
                                        AdocnSBO.Execute("SET SCHEMA """ & dbDVTCName & """")
                                        AdocnSBO.Execute("Update RDR1 SET ""ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                        AdocnSBO.Execute("Update QUT1 SET ""ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""ItemCode"")=UPPER('" & StrClean(key, False) & "')")

                                        Try
                                            AdocnSBO.Execute("Update ""@MG2S_DVTC_LACHL"" SET ""U_ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""U_ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                        Catch ex As Exception

                                        End Try

                                        AdocnSBO.Execute("SET SCHEMA """ & dbB1Name & """")
                                        AdocnSBO.Execute("Update ""@MG2S_DVTC_LACHL"" SET ""U_ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""U_ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                    Else

                                        'DBO, Attention, c'est pas clair...
                                        AdocnSBO.Execute("Update """ & dbDVTCName & """..RDR1 SET ""ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                        AdocnSBO.Execute("Update """ & dbDVTCName & """..QUT1 SET ""ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""ItemCode"")=UPPER('" & StrClean(key, False) & "')")

                                        Try
                                            AdocnSBO.Execute("Update """ & dbDVTCName & """..""@MG2S_DVTC_LACHL"" SET ""U_ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""U_ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                        Catch ex As Exception

                                        End Try

                                        AdocnSBO.Execute("Update """ & dbB1Name & """..""@MG2S_DVTC_LACHL"" SET ""U_ItemCode""='" & StrClean(ItemCode, False) & "' Where UPPER(""U_ItemCode"")=UPPER('" & StrClean(key, False) & "')")
                                    End If

                                End If
                                ' This commit covers the DI Add, the nested update and the
                                ' renames.
                                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                            Else
                                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                        End If
                        Return ErrorCode
                    Else
                        If BpTransactionLocked Then
                            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        LastImportErrors = "Impossible de recharger l'article que l'on vient de créer"
                        Return -1
                    End If

                Catch ex As Exception
                    If BpTransactionLocked AndAlso sbocomp.InTransaction Then
                        sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                    If isB1HVersion Then AdocnSBO.Execute("SET SCHEMA """ & dbB1Name & """")
                    Throw
                End Try
            End If

            ' Reached only with pitems set, since the creation path returns above.
            ErrorCode = oItems.Update

            If ErrorCode <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription

            If ErrorCode = 0 Then
                'Gestion des prix spéciaux : 
                '------------------------------
                Dim sp As clsSPPriceForBaseRef = New clsSPPriceForBaseRef(AppName, sbocomp, AdocnSBO, SetStatusBar)
                ' Special prices, then translations, for the same reference key. Each step runs
                ' only if the previous one returned 0, and a failure prefixes LastImportErrors
                ' with the step name.
                ErrorCode = sp.GetPricesFromBaseRef(key)

                If ErrorCode <> 0 Then
                    LastImportErrors = "Prix Spéciaux : " & LastImportErrors
                End If
            End If

            If ErrorCode = 0 Then
                'Gestion des traductions : 
                '-----------------------------
                Dim tr As clsTraductionForBaseRef = New clsTraductionForBaseRef(AppName, sbocomp, AdocnSBO, SetStatusBar)
                ErrorCode = tr.GetTraductionsFromBaseRef(key)
                If ErrorCode <> 0 Then
                    LastImportErrors = "Traductions : " & LastImportErrors
                End If
            End If



            '------------------------------------------------------
            Return ErrorCode


        Catch ex As Exception

            If BpTransactionLocked AndAlso sbocomp.InTransaction AndAlso pitems IsNot Nothing Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If

            If ex.InnerException Is Nothing = False Then
                LastImportErrors = ex.Message & " ( " & ex.InnerException.Message & ")" & vbCrLf & ex.StackTrace
            Else
                LastImportErrors = ex.Message & vbCrLf & ex.StackTrace
            End If
            ' Exceptions end here with -1 and a message that includes the stack trace.
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Reads the reference row for pItemCodeBaseRef in one SELECT. Each mapped value is written
    ''' into the Items object when pTableName is "OITM", or into its IntrastatExtension otherwise.
    ''' NULLs come back as markers ('NODATA' for text, -1 for numbers, a fixed placeholder date for
    ''' dates), so one type check per column can skip them. Returns True when the row exists, and
    ''' False otherwise with the object left unchanged.
    ''' </summary>
    Private Function FlushProperties(ByRef pItems As SAPbobsCOM.Items, ByRef pTB As SAPbobsCOM.Recordset, ByVal pItemCodeBaseRef As String, ByVal pTableName As String)
        '-------------------------------------------------------------------------------
        'On boucle sur toutes les propriétés définies dans la base : 
        '-------------------------------------------------------------------------------

        Dim MyType As Type
        Dim zz As Hashtable ' Table des PorpCorrespField des propriétés en cours
        Dim ItmTypeOfItems As Type
        Dim ItmObj As Object

        If pTableName = "OITM" Then
            zz = PropCorrespFieldOITM
            ItmTypeOfItems = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
            MyType = ItmTypeOfItems.GetInterface("IItems")
            ItmObj = pItems
        Else
            zz = PropCorrespFieldITM10
            ItmTypeOfItems = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
            MyType = ItmTypeOfItems.GetInterface("IItemIntrastatExtension")
            ItmObj = pItems.IntrastatExtension
        End If

        Dim LigneSelect As New Text.StringBuilder("Select ")
        Dim PInfo As PropertyInfo
        For Each PropName As String In zz.Keys
            If LigneSelect.ToString <> "Select " Then LigneSelect.Append(", ")


            ' Item properties are read as text.
            If pTableName = "OITM" AndAlso PropName.ToString.StartsWith("Property") Then
                LigneSelect.Append(" coalesce(Cast(""" + zz.Item(PropName) + """ as nvarchar(4000)),'NODATA') as """ + StrClean(PropName, False) + """")
            Else
                ' User fields get their SQL form from the DI field type; other field types are
                ' left out of the SELECT.
                If pTableName = "OITM" AndAlso PropName.ToString.StartsWith("U_") Then
                    Dim oFieldType As SAPbobsCOM.BoFieldTypes = pItems.UserFields.Fields.Item(PropName).Type
                    Select Case oFieldType
                        Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                            LigneSelect.Append(" coalesce(Cast(""" + zz.Item(PropName) + """ as nvarchar(4000)),'NODATA') as """ + StrClean(PropName, False) + """")
                        Case SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFieldTypes.db_Float
                            LigneSelect.Append(" coalesce(""" + zz.Item(PropName) + """,-1) as """ + StrClean(PropName, False) + """")
                        Case SAPbobsCOM.BoFieldTypes.db_Date
                            LigneSelect.Append(" coalesce(""" + zz.Item(PropName) + """,cast('18991231' as datetime)) as """ + StrClean(PropName, False) + """")
                        Case Else
                            Continue For
                    End Select

                    Continue For
                End If

                ' Other columns get their form from the reflected property type. String and
                ' BoYesNoEnum are read as text, DateTime uses the placeholder date, and everything
                ' else is numeric with -1.
                PInfo = MyType.GetProperty(PropName)
                Dim tt As String = PInfo.PropertyType.ToString
                If tt = GetType(String).ToString OrElse tt = GetType(SAPbobsCOM.BoYesNoEnum).ToString Then
                    LigneSelect.Append(" coalesce(Cast(""" + zz.Item(PropName) + """ as nvarchar(4000)),'NODATA') as """ + StrClean(PropName, False) + """")
                ElseIf tt = GetType(Date).ToString Then
                    LigneSelect.Append(" coalesce(""" + zz.Item(PropName) + """,cast('18991231' as datetime)) as """ + StrClean(PropName, False) + """")
                Else
                    LigneSelect.Append(" coalesce(""" + zz.Item(PropName) + """,-1) as """ + StrClean(PropName, False) + """")
                End If

            End If

        Next
        If pTableName = "OITM" Then
            LigneSelect.Append(" From ""@MG2S_DVT_OITM"" where UPPER(""" & PropCorrespFieldOITM.Item("ItemCode").ToString & """)=UPPER('" & StrClean(pItemCodeBaseRef, False) & "') ")
        Else
            ' ITM10 values are read through the parent Code of the matching reference row.
            LigneSelect.Append(" From ""@MG2S_DVT_ITM10"" where ""U_ParentKey"" in (SELECT ""Code"" from ""@MG2S_DVT_OITM"" where UPPER(""" & PropCorrespFieldOITM.Item("ItemCode").ToString & """)=UPPER('" & StrClean(pItemCodeBaseRef, False) & "') )")
        End If


        pTB.DoQuery(LigneSelect.ToString)

        If pTB.EoF = False Then

            Dim pvalue As Object
            Dim pName As String

            For j As Integer = 0 To pTB.Fields.Count - 1
                pvalue = pTB.Fields.Item(j).Value
                pName = pTB.Fields.Item(j).Name

                ' Markers become Nothing: 'NODATA', any date before the year-1900 cutoff, and -1.
                ' A value actually stored as -1 is therefore never written.
                Select Case pvalue.GetType.ToString
                    Case GetType(String).ToString
                        If pvalue = "NODATA" Then
                            pvalue = Nothing
                        End If
                    Case GetType(Date).ToString
                        If pvalue < (New Date(1900, 1, 1)) Then
                            pvalue = Nothing
                        End If
                    Case Else
                        If pvalue = -1 Then
                            pvalue = Nothing
                        End If
                End Select

                ' Column names are aliases built with StrClean, so only names that StrClean leaves
                ' unchanged find their entry and get written.
                If pvalue IsNot Nothing AndAlso zz.ContainsKey(pName) Then
                    Try
                        If pTableName = "OITM" AndAlso pName.ToString.StartsWith("Property") Then
                            'Gestion des properties 
                            Dim PrpNum As Integer = CInt(pName.ToString.Replace("Property", ""))

                            ' PropertyN writes Properties(N), where N is the text after
                            ' "Property".
                            pItems.Properties(PrpNum) = CType(pvalue, SAPbobsCOM.BoYesNoEnum)
                            Continue For

                        ElseIf pTableName = "OITM" AndAlso pName.ToString.StartsWith("U_") Then

                            pItems.UserFields.Fields.Item(pName).Value = pvalue
                            Continue For

                        End If
                        PInfo = MyType.GetProperty(pName)

                        ' Yes/no properties are converted to BoYesNoEnum before SetValue; other
                        ' values go in as read.
                        If PInfo.PropertyType.ToString = GetType(SAPbobsCOM.BoYesNoEnum).ToString Then
                            PInfo.SetValue(ItmObj, CType(pvalue, SAPbobsCOM.BoYesNoEnum), Nothing)
                        Else
                            PInfo.SetValue(ItmObj, pvalue, Nothing)
                        End If
                    Catch ex As Exception
                        ' Failures are rethrown with the value and field named, and the original
                        ' exception kept as inner exception.
                        Throw New Exception("Echec lors de l'inscription de la valeur '" & pvalue.ToString & "' dans le champs '" & pName & "'" & vbCrLf &
                                            "Il s'agit souvent de problèmes liés à des valeurs de longueur trop importante pour les champs SAP.", ex)
                    End Try

                End If

            Next
            Return True
        Else
            Return False
        End If

    End Function
    Public Function DropFromBaseRef(ByVal ItemCode As String) As Integer
        '-------------------------------------------------------------------------
        'On obtient la connexion sur le serveur : 
        Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        LastImportErrors = ""

        Try
            ' The code column name is resolved once per instance from PropCorrespFieldOITM.
            Static ItemField As String = ""

            'On verifie les correspondances entre champs et propriétés : 
            If ItemField = "" Then
                If PropCorrespFieldOITM.Count = 0 Then
                    PropCorrespFieldOITM.Clear()
                    rs.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" +
                            IIf(isB1HVersion, "||", "+") +
                            "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                    Do Until rs.EoF

                        PropCorrespFieldOITM.Add(rs.Fields.Item("Prop").Value.ToString, "U_" & rs.Fields.Item("ZU_NAME").Value.ToString)
                        rs.MoveNext()
                    Loop
                End If
                ' Without an ItemCode mapping, Hashtable.Item returns Nothing and ToString throws,
                ' which is reported as -1.
                ItemField = PropCorrespFieldOITM.Item("ItemCode").ToString
            End If

            rs.DoQuery("Delete from ""@MG2S_DVT_OITM"" where UPPER(""" & ItemField & """)=UPPER('" & StrClean(ItemCode, False) & "')")
            rs.DoQuery("Delete from ""@MG2S_DVT_ITM1"" where ""U_ParentKey"" not in (Select ""Code"" from ""@MG2S_DVT_OITM"" ) ")
            rs.DoQuery("Delete from ""@MG2S_DVT_ITM10"" where ""U_ParentKey"" not in (Select ""Code"" from ""@MG2S_DVT_OITM"" ) ")

            rs.DoQuery("Delete from ""@MG2S_DVT_OSPP"" where UPPER(""U_ItemCode"")= UPPER('" & StrClean(ItemCode, False) & "') ")
            rs.DoQuery("Delete from ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID"" not in (Select ""Code"" from ""@MG2S_DVT_OSPP"")")
            rs.DoQuery("Delete from ""@MG2S_DVT_SPP2"" where ""U_SPP1_ID"" not in (Select ""Code"" from ""@MG2S_DVT_SPP1"")")

            rs.DoQuery("Delete from ""@IXVINOR_DVT_MLT1"" where  UPPER(""U_ItemCode"") not in (Select UPPER(""" & ItemField & """) from ""@MG2S_DVT_OITM"" ) ")
            Return 0

        Catch ex As Exception

            If ex.InnerException Is Nothing = False Then
                LastImportErrors = ex.Message & " ( " & ex.InnerException.Message & ")"
            Else
                LastImportErrors = ex.Message
            End If

            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Imports each container row whose "Statut Import" is not "OK", so a rerun retries only failed
    ''' or untouched rows. Test mode calls ImportRowNumber with pTest True and ignores the create
    ''' flag; otherwise "Créer dans SAP" = "Y" forces the ERP import. Returns False if any row
    ''' reported ERREUR.
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As clsObjectForBaseRef.dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean

        Dim ErrorFound As Boolean = False
        ImportToSAP_StopCurrentImport = False

        Dim reader As New clsObjectForBaseRef.ContainerAccessTools(pContainer)

        Dim BenchTime As Date = Now
        Dim TotalRows As Integer = CInt(pContainer.Rows.Count)
        Dim LineResult() As String

        For iRowIndex As Integer = 0 To TotalRows - 1
            BenchTime = Now
            ' Only rows not yet marked "OK" are processed. A test status reads "TEST : OK" and is
            ' therefore processed again on the next run.
            If reader.ContainerReadValue("Statut Import", iRowIndex) <> "OK" Then

                If NotifyAvancement IsNot Nothing Then NotifyAvancement.Invoke(iRowIndex + 1, TotalRows, "Article " + reader.ContainerReadValue("ItemCode", iRowIndex))

                Dim CreateInSAP As Boolean = reader.ContainerReadValue("Créer dans SAP", iRowIndex) = "Y"
                ' #RowNum is the transcoded line number that TranscoddedLoad assigned.
                Dim TrancodedRowNum As Integer = CInt(reader.ContainerReadValue("#RowNum", iRowIndex))
                '-------------------------------------------------------------------------------------------------- 
                If ImportToSAP_IsTest Then
                    LineResult = ImportRowNumber(TrancodedRowNum, ImportToSAP_WithSimulation, ImportToSAP_ImportMode, True)
                Else
                    LineResult = ImportRowNumber(TrancodedRowNum, ImportToSAP_WithSimulation, ImportToSAP_ImportMode, False, CreateInSAP)
                End If

                If ImportToSAP_IsTest Then
                    reader.ContainerWriteValue("Statut Import", iRowIndex, "TEST : " & LineResult(0))
                Else
                    reader.ContainerWriteValue("Statut Import", iRowIndex, LineResult(0))
                End If

                ' The detail starts with "Création" or "Mise à jour" depending on
                ' ImportRowNumber's action slot, followed by its message when there is one.
                If LineResult(1) = "ADD" Then
                    reader.ContainerWriteValue("Détail", iRowIndex, "Création" + IIf(LineResult(2) <> "", " : " + LineResult(2), ""))
                Else
                    reader.ContainerWriteValue("Détail", iRowIndex, "Mise à jour" + IIf(LineResult(2) <> "", " : " + LineResult(2), ""))
                End If
                If LineResult(0) = "ERREUR" Then ErrorFound = True
            End If

            ' The stop flag is checked after each row and then reset, so a stop request ends only
            ' the current import.
            If ImportToSAP_StopCurrentImport Then
                ImportToSAP_StopCurrentImport = False
                Exit For
            End If
        Next


        Return Not ErrorFound
    End Function

    ''' <summary>
    ''' Passes "#RowNum" and "Item" to the overload of GenereErrorFile that takes them.
    ''' </summary>
    Public Overrides Sub GenereErrorFile(pFileName As String, pPreviewContainer As Object)
        GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", "Item")
    End Sub

End Class
