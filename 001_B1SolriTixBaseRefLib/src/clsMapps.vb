''' <summary>
''' Holds the set of field mappings that tie columns of an import source to target fields in the
''' company database, for one import type (items, discounts, special prices, translations or a user
''' table). Mappings come from a named configuration stored in the maps user table, or are built by
''' matching target names to column names when no name is given. They can be edited with Clear and
''' addMapps, stored with Save, and pushed into the import object with Apply. Lines live in
''' ListOfMapps, indexed by position, and non-reverse mappings are also indexed by target field in
''' MappDefByTarget, so both must change together. Target and source lists are built on first use
''' and cached.
''' </summary>
Public Class clsMapps

    ''' <summary>
    ''' Only Load sets this, and only for the discount and special-price types. When it is True,
    ''' lines are not indexed by target, so the same target may appear more than once.
    ''' </summary>
    Public isReverseMapp As Boolean = False
    Dim ObjForBaseRef As clsObjectForBaseRef
    Dim TypeMapp As clsObjectForBaseRef.enImportObjectType
    Dim TypeMappStr As String
    Dim UserTableName As String = ""

    ''' <summary>
    ''' Keys are always the count at insertion time, so they run 0 to Count-1 with no gaps, which
    ''' Apply and Save rely on when they loop by index.
    ''' </summary>
    Dim ListOfMapps As New Dictionary(Of Integer, clsMappsLines)()


    ''' <summary>
    ''' One mapping line: where the value comes from and which target field and user-field name it
    ''' is written to.
    ''' </summary>
    Public Class clsMappsLines

        Public TargetField As String = ""
        Public TargetZU As String = ""

        Public SourceField As String = ""
        ''' <summary>
        ''' Holds a column index as text, or "UDV", "Concat", "Recod" or "-1"; "-1" means no source,
        ''' and Load drops such lines.
        ''' </summary>
        Public SourceFileColNum As String = "-1"
        Public SourceType As en_SourceType = en_SourceType.User
        Public SourceDeviseField As String = ""
        ''' <summary>
        ''' Used only for price-list targets of the item import; either a column index or a "Dflt :
        ''' " currency entry.
        ''' </summary>
        Public SourceDeviseFileColNum As String = "-1"

        Public DefaultValue As String = ""

        ''' <summary>
        ''' These defaults stay unless Load reads separators or addMapps receives both of them;
        ''' Apply passes them only to "IT." targets.
        ''' </summary>
        Public FieldSeperator As String = "="
        Public RecordSeperator As String = ";"

        Public Enum en_SourceType
            User = 0
            File = 1
        End Enum

    End Class


    ''' <summary>
    ''' Lists the distinct names of the saved configurations for this import type, and for user
    ''' tables only those of the current table. GROUP BY removes the repeat that each line of a
    ''' configuration would give. The result is a VB Collection, so it is 1-based.
    ''' </summary>
    Public Function ListOfConfiguration() As Collection


        Dim rsetMapp As SAPbobsCOM.Recordset
        rsetMapp = ObjForBaseRef.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If TypeMapp <> clsObjectForBaseRef.enImportObjectType.eUserTable Then
            rsetMapp.DoQuery("Select ""U_MAP_NAME"" from ""@IXVINOR_DVT_MAPS"" Where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' group by ""U_MAP_NAME""")
        Else
            rsetMapp.DoQuery("Select ""U_MAP_NAME"" from ""@IXVINOR_DVT_MAPS"" Where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and ""U_TABLENAME""='" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "' group by ""U_MAP_NAME""")
        End If

        Dim clCol As New Collection
        While rsetMapp.EoF = False
            clCol.Add(rsetMapp.Fields.Item(0).Value)
            rsetMapp.MoveNext()
        End While

        Return clCol

    End Function

    ''' <summary>
    ''' pTableName is read only for the user-table type. The type is turned into the code stored in
    ''' U_MAP_TYPE, then Load runs with no name, so a new instance starts with the automatic
    ''' name-matched mapping.
    ''' </summary>
    Friend Sub New(ByVal pObjForBaseRef As clsObjectForBaseRef, ByVal pTypeMapp As clsObjectForBaseRef.enImportObjectType, Optional ByVal pTableName As String = Nothing)

        ObjForBaseRef = pObjForBaseRef
        TypeMapp = pTypeMapp

        Select Case TypeMapp
            Case clsObjectForBaseRef.enImportObjectType.eArticles
                TypeMappStr = "Items"
            Case clsObjectForBaseRef.enImportObjectType.ePriceList
                TypeMappStr = "Remise"
            Case clsObjectForBaseRef.enImportObjectType.eBusinessPartner
                TypeMappStr = "SpPrice"
            Case clsObjectForBaseRef.enImportObjectType.eTradType
                TypeMappStr = "Trad"
            Case clsObjectForBaseRef.enImportObjectType.eUserTable
                TypeMappStr = "TU"
                UserTableName = pTableName
        End Select

        ' Load reads the ObjForBaseRef columns, so the import object must already know its columns
        ' at this point.
        Load()
    End Sub


    Public ReadOnly Property MappsCount() As Integer
        Get
            Return ListOfMapps.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an index outside 0 to MappsCount-1.
    ''' </summary>
    Public Function GetMappDefById(ByVal pId As Integer) As clsMappsLines
        If ListOfMapps.ContainsKey(pId) Then
            Return ListOfMapps(pId)
        Else
            Return Nothing
        End If
    End Function

    Dim _CorrespondanceTargetFields_ZU As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Maps each target name shown to the user to the user-field name the import object writes,
    ''' built once per instance from the database. Fixed entries are added before the query rows, so
    ''' a query row with the same key would make Add throw.
    ''' </summary>
    Public ReadOnly Property CorrespondanceTargetFields_ZU() As Dictionary(Of String, String)
        Get
            If _CorrespondanceTargetFields_ZU Is Nothing Then
                ' A true isB1HVersion selects "||" for string concatenation in the SQL and
                ' otherwise "+".
                Using DIStandard As New MG2S_SBOClass.SBOTools.DI.BusinessObjectManager(ObjForBaseRef.sbocomp)

                    Dim rst As SAPbobsCOM.Recordset = DIStandard.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                    If TypeOf ObjForBaseRef Is clsArticleForBaseRef Then
                        ' For items, each property row is joined to the user field whose alias is
                        ' "Field" plus its number, so U_UDT_ZU 12 gives alias "Field12". The same
                        ' is done with a "10." prefix on both sides for the second table. Each
                        ' price list gives "Liste px : " plus its name, paired with "PriceList"
                        ' plus its number, so list 3 named "Base" maps "Liste px : Base" to
                        ' "PriceList3".
                        rst.DoQuery("Select T1.""U_UDT_Prop"" as ""Champ destination"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" & _
                                                    IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) " & _
                                                    "union all " & _
                                                    "Select '10.'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "T1.""U_UDT_Prop"" as ""Champ destination"", '10.'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_ITM10_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_ITM10' and T2.""AliasID""='Field'" & _
                                                    IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) " & _
                                                    "union all " & _
                                                    "Select 'Liste px : '" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "T1.""ListName"" , 'PriceList'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "cast(T1.""ListNum""   as varchar(10)) from OPLN T1 ORDER BY  ""Champ destination"" ")
                    ElseIf TypeOf ObjForBaseRef Is clsSPPriceForBaseRef Then
                        ' The table prefix is stripped and the alias appended, so alias X of
                        ' '@MG2S_DVT_SPP1' becomes "SPP1.X" on both sides. Linked fields
                        ' (RTable set) and the ID field are excluded.
                        rst.DoQuery("select replace(""TableID"" ,'@MG2S_DVT_','')" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "'.'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & """AliasID"" as ""Champ destination"",  replace(""TableID"" ,'@MG2S_DVT_','')" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "'.'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & """AliasID"" as ""ZU_NAME"" from CUFD  " & _
                                     "where ""TableID"" in ('@MG2S_DVT_OSPP','@MG2S_DVT_SPP1', '@MG2S_DVT_SPP2') " & _
                                     "and coalesce(""RTable"",'') ='' and ""AliasID""<>'ID' ORDER BY ""Champ destination"" ")
                    ElseIf TypeOf ObjForBaseRef Is clsTraductionForBaseRef Then
                        ' Translation targets come from the item properties marked as
                        ' translatable; ItemCode is left out here because it is added below as a
                        ' fixed key entry.
                        rst.DoQuery("Select T1.""U_UDT_Prop"" as ""Champ destination"", T2.""AliasID"" as ""ZU_NAME"" from ""@MG2S_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@MG2S_DVT_OITM' and T2.""AliasID""='Field'" & _
                                                    IIf(ObjForBaseRef.isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) " & _
                                                    "where T1.""U_UDT_Prop""<> 'ItemCode' and T1.""U_TradEnabled""='Y' ORDER BY  ""Champ destination"" ")
                    ElseIf TypeOf ObjForBaseRef Is clsUserTableForBaseRef Then
                        ' The table name is compared in upper case on both sides, and each field
                        ' is exposed under its "U_" name as both the display name and the field
                        ' name.
                        rst.DoQuery("select 'U_'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & """AliasID"" as ""Champ destination"",  'U_'" & IIf(ObjForBaseRef.isB1HVersion, "||", "+") & """AliasID"" as ""ZU_NAME"" from CUFD  " & _
                                     "where UPPER(""TableID"") = UPPER('" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "') " & _
                                     "ORDER BY ""Champ destination"" ")

                    End If


                    _CorrespondanceTargetFields_ZU = New Dictionary(Of String, String)
                    If TypeOf ObjForBaseRef Is clsArticleForBaseRef Then
                        _CorrespondanceTargetFields_ZU.Add("A créer dans SAP", "Create@SAP")
                    End If

                    If TypeOf ObjForBaseRef Is clsTraductionForBaseRef Then
                        _CorrespondanceTargetFields_ZU.Add("ItemCode", "@ItemCode")
                        _CorrespondanceTargetFields_ZU.Add("LangCode", "@LangCode")
                    End If


                    If TypeOf ObjForBaseRef Is clsUserTableForBaseRef Then
                        _CorrespondanceTargetFields_ZU.Add("Code", "Code")
                        _CorrespondanceTargetFields_ZU.Add("Name", "Name")
                    End If


                    While rst.EoF = False
                        _CorrespondanceTargetFields_ZU.Add(rst.Fields.Item(0).Value, rst.Fields.Item(1).Value)
                        rst.MoveNext()
                    End While
                End Using

            End If
            Return _CorrespondanceTargetFields_ZU
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown target. Load relies on this to drop saved lines whose target
    ''' does not exist in the current database.
    ''' </summary>
    Default Public ReadOnly Property TargetZuForField(ByVal pTargetField) As String
        Get
            If CorrespondanceTargetFields_ZU.ContainsKey(pTargetField) Then
                Return CorrespondanceTargetFields_ZU.Item(pTargetField)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Dim MappDefByTarget As New Dictionary(Of String, clsMappsLines)

    Public Function GetMappDefByTarget(ByVal pTargetField As String) As clsMappsLines
        ' Reverse mappings never fill MappDefByTarget, so for them this always returns Nothing,
        ' even when a line has that target.
        If isReverseMapp Then Return Nothing
        If MappDefByTarget.ContainsKey(pTargetField) Then
            Return MappDefByTarget(pTargetField)
        Else
            Return Nothing
        End If
    End Function


    Dim _SourceFields As Dictionary(Of String, String) = Nothing
    Dim _SourceDFields As Dictionary(Of String, String) = Nothing

    Public ReadOnly Property SourceFields() As Dictionary(Of String, String)
        Get
            If _SourceFields Is Nothing Then
                initSourceFields()
            End If
            Return _SourceFields
        End Get
    End Property

    Public ReadOnly Property SourceDFields() As Dictionary(Of String, String)
        Get
            If _SourceDFields Is Nothing Then
                initSourceFields()
            End If
            Return _SourceDFields
        End Get
    End Property

    ''' <summary>
    ''' Builds the choices offered as sources. Both lists are keyed by column index as text ("0",
    ''' "1", …) with the column name as value, so a key can be stored directly in SourceFileColNum.
    ''' Only the main list gets the special sources, and only the currency list gets the default
    ''' currencies.
    ''' </summary>
    Private Sub initSourceFields()
        _SourceFields = New Dictionary(Of String, String)
        _SourceDFields = New Dictionary(Of String, String)

        For i As Integer = 0 To ObjForBaseRef.ColCount - 1
            _SourceFields.Add(i.ToString, ObjForBaseRef(i))
            _SourceDFields.Add(i.ToString, ObjForBaseRef(i))
        Next

        _SourceFields.Add("UDV", "Valeur définie par l'utilisateur")
        _SourceFields.Add("Concat", "Concaténation ou SQL")
        _SourceFields.Add("Recod", "Table de correspondance")
        _SourceFields.Add("-1", "Aucun")

        _SourceDFields.Add("-1", "Aucun")

        Dim rset As SAPbobsCOM.Recordset = ObjForBaseRef.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rset.DoQuery("Select ""CurrCode"" from OCRN")
        While rset.EoF = False
            ' Each currency adds a key such as "Dflt : EUR" with the text "EUR par défaut". Load
            ' and addMapps detect the "Dflt : " prefix and keep this key as it is instead of
            ' turning it into a column number.
            _SourceDFields.Add("Dflt : " & rset.Fields.Item(0).Value.ToString, rset.Fields.Item(0).Value.ToString & " par défaut")
            rset.MoveNext()
        End While

    End Sub


    ''' <summary>
    ''' With a name, rebuilds the mapping from the stored lines of that configuration. With no name,
    ''' matches targets to source columns of the same name. Both indexes are emptied first, so lines
    ''' added earlier are lost.
    ''' </summary>
    Public Sub Load(Optional ByVal pMappName As String = "")
        ListOfMapps.Clear()
        MappDefByTarget.Clear()

        Using DIStandard As New MG2S_SBOClass.SBOTools.DI.BusinessObjectManager(ObjForBaseRef.sbocomp)
            Dim rsetMapp As SAPbobsCOM.Recordset = DIStandard.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            If pMappName <> "" Then

                If TypeMapp = clsObjectForBaseRef.enImportObjectType.ePriceList OrElse TypeMapp = clsObjectForBaseRef.enImportObjectType.eBusinessPartner Then
                    ' The configuration's reverse flag is read before the lines, because it
                    ' decides whether the lines below are indexed by target.
                    isReverseMapp = MG2S_SBOClass.SBOTools.GetSelect("SELECT TOP 1 ""U_REVERSE_MAP"" from ""@IXVINOR_DVT_MAPS"" where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and ""U_MAP_NAME""='" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "'") = "Y"
                Else
                    isReverseMapp = False
                End If

                If TypeMapp <> clsObjectForBaseRef.enImportObjectType.eUserTable Then
                    rsetMapp.DoQuery("Select * from ""@IXVINOR_DVT_MAPS"" Where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and  ""U_MAP_NAME""='" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "'")
                Else
                    rsetMapp.DoQuery("Select * from ""@IXVINOR_DVT_MAPS"" Where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and  ""U_MAP_NAME""='" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "' and ""U_TABLENAME""='" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "'")
                End If

                While rsetMapp.EoF = False

                    Dim clMapps As New clsMappsLines()

                    clMapps.TargetField = rsetMapp.Fields.Item("U_TARGET").Value
                    ' Targets starting with "IT." use the target itself as the field name, so they
                    ' never get Nothing here and are never dropped for a missing target.
                    If clMapps.TargetField.StartsWith("IT.") Then
                        clMapps.TargetZU = clMapps.TargetField
                    Else
                        clMapps.TargetZU = Me.TargetZuForField(clMapps.TargetField)
                    End If

                    clMapps.SourceField = rsetMapp.Fields.Item("U_SOURCE").Value

                    ' "UDV" lines carry a constant value from U_Val rather than a column.
                    If clMapps.SourceField = "UDV" Then
                        clMapps.SourceFileColNum = "UDV"
                        clMapps.DefaultValue = rsetMapp.Fields.Item("U_Val").Value.ToString
                        clMapps.SourceType = clsMappsLines.en_SourceType.User
                    Else
                        clMapps.SourceType = clsMappsLines.en_SourceType.File

                        Dim strSource As String = clMapps.SourceField
                        ' U_SOURCE holds a column name, and it is turned back into the column's
                        ' current index. A column missing from the present source gives "-1", and
                        ' the line is then dropped below.
                        strSource = IIf(strSource <> "Concat" And strSource <> "Recod", ObjForBaseRef.GetColNum(strSource), strSource)

                        clMapps.SourceFileColNum = strSource

                        ' "Concat" and "Recod" lines keep their expression or lookup definition in
                        ' DefaultValue.
                        If strSource = "Concat" OrElse strSource = "Recod" Then
                            clMapps.DefaultValue = rsetMapp.Fields.Item("U_Val").Value.ToString
                        End If

                    End If

                    ' Item price-list targets also store the source of their currency, either a
                    ' fixed "Dflt : " entry or a column name turned into its index.
                    If TypeMapp = clsObjectForBaseRef.enImportObjectType.eArticles AndAlso clMapps.TargetField.StartsWith("Liste px : ") Then
                        clMapps.SourceDeviseField = rsetMapp.Fields.Item("U_SOURCED").Value.ToString
                        If clMapps.SourceDeviseField.StartsWith("Dflt : ") Then
                            clMapps.SourceDeviseFileColNum = clMapps.SourceDeviseField
                        Else
                            clMapps.SourceDeviseFileColNum = ObjForBaseRef.GetColNum(clMapps.SourceDeviseField)
                        End If

                    End If

                    clMapps.RecordSeperator = rsetMapp.Fields.Item("U_IT_REC_SEP").Value
                    clMapps.FieldSeperator = rsetMapp.Fields.Item("U_IT_FLD_SEP").Value

                    If clMapps.TargetZU IsNot Nothing AndAlso clMapps.SourceFileColNum <> "-1" Then 'enleve les correspondance avec destination absente du DB courante
                        ListOfMapps.Add(ListOfMapps.Count, clMapps)
                        If isReverseMapp = False Then
                            ' Dictionary.Add throws if two stored lines share a target in a
                            ' non-reverse configuration.
                            MappDefByTarget.Add(clMapps.TargetField, clMapps)
                        End If
                    End If

                    rsetMapp.MoveNext()
                End While


            Else

                Dim SourceFileColNum As String
                Dim TargetField As String
                Dim TargetZu As String
                ' Each target is tried against a column of the same name. When that fails, the
                ' "Liste px : " prefix is removed, so target "Liste px : Base" can match a column
                ' named "Base".
                For Each TargetField In Me.CorrespondanceTargetFields_ZU.Keys
                    TargetZu = Me.TargetZuForField(TargetField)
                    ' isReverseMapp is not reset on this path and keeps whatever value it had
                    ' before.
                    SourceFileColNum = ObjForBaseRef.GetColNum(TargetField.Trim) ' tenir compte d'un champ identique

                    If SourceFileColNum = "-1" Then SourceFileColNum = ObjForBaseRef.GetColNum(TargetField.Replace("Liste px : ", "").Trim) ' tenir compte d'un champ identique

                    If SourceFileColNum <> "-1" Then
                        Dim clMapps As New clsMappsLines()
                        clMapps.TargetField = TargetField
                        clMapps.TargetZU = TargetZu
                        clMapps.SourceField = TargetField
                        clMapps.SourceFileColNum = SourceFileColNum
                        clMapps.SourceType = clsMappsLines.en_SourceType.File
                        ListOfMapps.Add(ListOfMapps.Count, clMapps)
                        If isReverseMapp = False Then
                            MappDefByTarget.Add(clMapps.TargetField, clMapps)
                        End If

                    End If

                Next

            End If
        End Using
    End Sub

    ''' <summary>
    ''' Empties both indexes together so they stay in step; the saved configuration is untouched
    ''' until Save.
    ''' </summary>
    Public Sub Clear()
        ListOfMapps.Clear()
        MappDefByTarget.Clear()
    End Sub

    ''' <summary>
    ''' pSourceFileColNum must be "UDV", "Concat", "Recod" or a column index as text, because any
    ''' other value goes through CInt. pSourceDeviseColNum is read only for item price-list targets.
    ''' The separators are used only when both are given. Unlike Load, this does not drop lines
    ''' whose target has no field name.
    ''' </summary>
    Public Sub addMapps(ByVal pTargetField As String, ByVal pTargetZU As String, ByVal pSourceFileColNum As String, ByVal pSourceValue As String, ByVal pSourceDeviseColNum As String, Optional ByVal pInterpreteur_FieldSeperator As String = Nothing, Optional ByVal pInterpreteur_RecordSeperator As String = Nothing)

        ' The check runs before anything is built, so a rejected target leaves both indexes
        ' unchanged.
        If isReverseMapp = False AndAlso MappDefByTarget.ContainsKey(pTargetField) Then
            Throw New Exception("Le champs " & pTargetField & " est déja lié")
        End If

        Dim clMapps As New clsMappsLines()
        clMapps.TargetField = pTargetField
        If clMapps.TargetField.StartsWith("IT.") Then
            clMapps.TargetZU = clMapps.TargetField
        Else
            clMapps.TargetZU = Me.TargetZuForField(clMapps.TargetField)
        End If
        clMapps.SourceFileColNum = pSourceFileColNum

        If clMapps.SourceFileColNum = "UDV" Then
            clMapps.SourceField = "UDV"
            clMapps.DefaultValue = pSourceValue
            clMapps.SourceType = clsMappsLines.en_SourceType.User
        Else
            clMapps.SourceType = clsMappsLines.en_SourceType.File
            If clMapps.SourceFileColNum <> "Concat" And clMapps.SourceFileColNum <> "Recod" Then
                ' The column index is turned into the column name so that Save stores a name,
                ' which Load turns back into an index.
                clMapps.SourceField = ObjForBaseRef(CInt(clMapps.SourceFileColNum))
            Else
                clMapps.SourceField = clMapps.SourceFileColNum
            End If
            If clMapps.SourceField = "Concat" OrElse clMapps.SourceFileColNum = "Recod" Then
                clMapps.DefaultValue = pSourceValue
            End If
        End If

        If TypeMapp = clsObjectForBaseRef.enImportObjectType.eArticles AndAlso clMapps.TargetField.StartsWith("Liste px : ") Then
            clMapps.SourceDeviseFileColNum = pSourceDeviseColNum
            If pSourceDeviseColNum.StartsWith("Dflt : ") Then
                clMapps.SourceDeviseField = clMapps.SourceDeviseFileColNum
            Else
                clMapps.SourceDeviseField = ObjForBaseRef(CInt(clMapps.SourceDeviseFileColNum))
            End If
        End If

        If Not pInterpreteur_FieldSeperator Is Nothing AndAlso Not pInterpreteur_RecordSeperator Is Nothing Then
            clMapps.FieldSeperator = pInterpreteur_FieldSeperator
            clMapps.RecordSeperator = pInterpreteur_RecordSeperator
        End If

        ' The line is added to both indexes only after every conversion above has succeeded, so a
        ' failing CInt leaves neither index changed.
        ListOfMapps.Add(ListOfMapps.Count, clMapps)

        If isReverseMapp = False Then
            MappDefByTarget.Add(clMapps.TargetField, clMapps)
        End If

    End Sub


    ''' <summary>
    ''' Replaces the import object's mappings with the current lines in index order.
    ''' </summary>
    Public Sub Apply()

        ObjForBaseRef.ClearMapps()

        Dim colSep1 As New Collection()
        Dim colSep2 As New Collection()

        For i As Integer = 0 To ListOfMapps.Count - 1

            Dim clMapps As clsMappsLines = ListOfMapps(i)
            ObjForBaseRef.SetMapps(clMapps.TargetZU, clMapps.TargetField, clMapps.SourceFileColNum, clMapps.DefaultValue, clMapps.SourceDeviseFileColNum)

            If clMapps.TargetField.StartsWith("IT.") Then
                ' The interpreter is found by the text after "IT.", so target "IT.X" sets the
                ' separators of interpreter "X". A name that is not in ListOfInterpreteur makes
                ' the lookup throw.
                clsInterpreteurs.ListOfInterpreteur(clMapps.TargetField.Substring(3)).setSepartors(clMapps.RecordSeperator, clMapps.FieldSeperator)
            End If

        Next

        ' For special prices, these two steps run only once every mapping has been set, because
        ' they work on the mapped values.
        If TypeOf ObjForBaseRef Is clsSPPriceForBaseRef Then
            DirectCast(ObjForBaseRef, clsSPPriceForBaseRef).InterpreteValues()
            DirectCast(ObjForBaseRef, clsSPPriceForBaseRef).ExpandRows()
        End If

    End Sub


    ''' <summary>
    ''' Saves the current lines under pMappName for this type and table.
    ''' </summary>
    Public Sub Save(ByVal pMappName As String)
        Dim rsetMapp As SAPbobsCOM.Recordset = ObjForBaseRef.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        ' Every stored line of this name, type and table is removed first, so saving replaces the
        ' whole mapping with the current lines rather than merging with them.
        rsetMapp.DoQuery("delete from ""@IXVINOR_DVT_MAPS"" where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and ""U_MAP_NAME""='" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "' and ""U_TABLENAME""='" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "'")

        For i As Integer = 0 To ListOfMapps.Count - 1
            Dim clMapps As clsMappsLines = ListOfMapps(i)

            ' Each insert takes one more than the highest numeric Code in the table as both Code
            ' and Name, or 1 when the table is empty. For example, existing codes up to 41 give
            ' "42". U_SOURCED is first written as "-1" and filled only by the update below.
            rsetMapp.DoQuery("INSERT INTO ""@IXVINOR_DVT_MAPS""(""Code"",""Name"",""U_MAP_NAME"",""U_MAP_TYPE"",""U_TABLENAME"",""U_TARGET"",""U_SOURCE"",""U_VAL"",""U_SOURCED"",""U_REVERSE_MAP"",""U_IT_REC_SEP"",""U_IT_FLD_SEP"")select cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)) , cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)), '" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "' , '" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(clMapps.TargetField, False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(clMapps.SourceField, False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(clMapps.DefaultValue, False) & "' ,'-1' ,'" & MG2S_ClassLib.Objets.StrClean(IIf(isReverseMapp, "Y", "N"), False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(clMapps.RecordSeperator, False) & "' ,'" & MG2S_ClassLib.Objets.StrClean(clMapps.FieldSeperator, False) & "' from ""@IXVINOR_DVT_MAPS"" ")
            ' Only lines with a currency source need the second statement. Those are the item
            ' price-list targets set through Load or addMapps.
            If clMapps.SourceDeviseFileColNum <> "-1" Then
                ' The update finds the row just inserted by type, name, table and target, so it
                ' relies on each target appearing once per saved mapping.
                rsetMapp.DoQuery("Update ""@IXVINOR_DVT_MAPS"" Set ""U_SOURCED""='" & MG2S_ClassLib.Objets.StrClean(clMapps.SourceDeviseField, False) & "' where ""U_MAP_TYPE""='" & MG2S_ClassLib.Objets.StrClean(TypeMappStr, False) & "' and ""U_MAP_NAME""='" & MG2S_ClassLib.Objets.StrClean(pMappName, False) & "' and ""U_TABLENAME""='" & MG2S_ClassLib.Objets.StrClean(UserTableName, False) & "' and ""U_TARGET""='" & MG2S_ClassLib.Objets.StrClean(clMapps.TargetField, False) & "' ")
            End If

        Next

    End Sub


End Class
