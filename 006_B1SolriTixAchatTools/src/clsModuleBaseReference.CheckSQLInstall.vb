' Creates or refreshes the database objects that present SAP Business One item, price-list,
' translation and special-price data merged with rows kept in the add-on's own reference tables,
' so readers see one combined set keyed by item code. CheckSQLInstall first settles the stored
' InclBothCode setting, asking the user when forced. It then gets column lists and a filter column
' from PreBuildBaseRefViews, which the item, ITM10, price-list and translation views and the
' item-code lookup function splice into their SQL. Next it installs four stored procedures that
' copy or upsert special prices into the reference tables, and three views that merge those tables
' with OSPP, SPP1 and SPP2. Each object is written twice, in SQLScript for HANA and in T-SQL
' otherwise, chosen by isB1HVersion.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass

Partial Public Class clsModuleBaseReference
    Inherits clsModules


#Region "Installation"
    ''' <summary>
    ''' Returns True when every statement ran, and False after any exception, with details left in
    ''' the LastError fields. pForce does three things: it asks the user whether to keep the
    ''' duplicated alternate-code rows, it rewrites the stored choice, and it drops the
    ''' special-price procedures and views so they are recreated from the current definitions.
    ''' Without pForce, those procedures and views are created only when missing. The item,
    ''' price-list and translation views are rebuilt on every call whenever a filter column is
    ''' obtained.
    ''' </summary>
    Public Overrides Function CheckSQLInstall(Optional pForce As Boolean = False) As Boolean
        ' Stays False unless execution reaches the end of the Try block.
        Dim retVal As Boolean
        Dim stackTrace As String = ""
        Try
            ' Defaults to True, so unless the stored setting says N, the views keep the rows
            ' duplicated under the alternate item code.
            Dim InclBothCode As Boolean = True
            ' Reads the single setting from the parameter table; the query has no WHERE clause, so
            ' it relies on the table holding one row.
            Dim valbco As String = SBOTools.GetSelect("SELECT ""U_InclBothCode"" from ""@MG2S_DVT_PARAM_REF""")
            If valbco = "N" Then
                InclBothCode = False
            ElseIf valbco = "Y" Then
                InclBothCode = True
            Else
                ' Any value other than N or Y inserts a default row with Code 1 and Y, which
                ' matches the True already held in InclBothCode.
                SBOTools.SQLExec("Insert into ""@MG2S_DVT_PARAM_REF"" (""Code"", ""Name"", ""U_InclBothCode"") Values ('1','1','Y')")
            End If

            ' The forced path lets the user change the setting. MessageBox returns the 1-based
            ' index of the clicked button, so 1 means the first button, Oui.
            If pForce Then
                ' Only Oui on this question followed by Oui on the confirmation sets False. Non on
                ' either dialog sets True, so a forced run always rewrites the setting, even when
                ' it was N before.
                If sboapp.MessageBox("Souhaitez vous désactiver le union ALL des vues, pour les articles à série de numérotation, permettant de retrouver les informations à partir du code SolriTix?", 2, "Oui", "Non") = 1 Then
                    If sboapp.MessageBox("Attention, vous devrez tenir compte de cette désactivation dans les script SolriTix. Veuillez vous référer à la notice. Confirmer ? ", , "Oui", "Non") = 1 Then
                        InclBothCode = False
                    Else
                        InclBothCode = True
                    End If
                Else
                    InclBothCode = True
                End If

                ' Stores the answer on every row of the parameter table; the views built below
                ' read the local InclBothCode, not this table.
                SBOTools.SQLExec("UPDATE ""@MG2S_DVT_PARAM_REF"" SET ""U_InclBothCode""='" & IIf(InclBothCode, "Y", "N") & "'")
            End If

            Dim ts = Now
            ' Called for the same two table keys, and in the same order, that PreBuildBaseRefViews
            ' receives next.
            Init_BaseRef_ParamTable("OITM")
            Init_BaseRef_ParamTable("ITM10")

            ' Each pair feeds the two sides of one UNION ALL. The BOTHREF list goes into the
            ' selects on the SAP table (OITM or ITM10), and the ONLYREF list into the select on
            ' the matching reference table. SQL needs both lists to give the same number of
            ' columns in a compatible order, or CREATE VIEW fails.
            Dim ColONLYREF, ColBOTHREF As String
            ColONLYREF = ""
            ColBOTHREF = ""
            Dim ColITM10_ONLYREF, ColITM10_BOTHREF As String
            ColITM10_ONLYREF = ""
            ColITM10_BOTHREF = ""
            ' Filter is spliced into the SQL as a column of the _DVT_OITM reference table that
            ' carries the item code there. It starts empty and is tested after the
            ' PreBuildBaseRefViews calls below.
            Dim Filter As String = ""

            ' Only the OITM call receives Filter. The ITM10 call passes a literal empty string, so
            ' the filter column used by every object below comes from the OITM pass.
            PreBuildBaseRefViews("OITM", Filter, ColBOTHREF, ColONLYREF)
            PreBuildBaseRefViews("ITM10", "", ColITM10_BOTHREF, ColITM10_ONLYREF)

            ' Without a filter column the reference selects cannot be written, so this whole block
            ' is skipped: the lookup function and four views. When it runs, the objects are
            ' dropped and recreated on every call, forced or not, so they follow the current
            ' column lists and InclBothCode.
            If Filter <> "" Then
                ' Each object is dropped only if present, because a plain DROP fails on a missing
                ' object and the CREATE below fails on an existing one.
                If SBOTools.SQL_ObjectExist("MG2S_DVT_ListeArticles", SBOTools.Sql_Object_Type.View) Then ADOcnSBO.Execute("drop view ""MG2S_DVT_ListeArticles""")

                If SBOTools.SQL_ObjectExist("MG2S_DVT_vwITM10", SBOTools.Sql_Object_Type.View) Then ADOcnSBO.Execute("drop view ""MG2S_DVT_vwITM10""")
                If SBOTools.SQL_ObjectExist("MG2S_DVT_ListesPrix", SBOTools.Sql_Object_Type.View) Then ADOcnSBO.Execute("drop view ""MG2S_DVT_ListesPrix""")
                If SBOTools.SQL_ObjectExist("SYMETIX_DTVC_fnGetItemCode", SBOTools.Sql_Object_Type.Function_) Then ADOcnSBO.Execute("DROP FUNCTION ""SYMETIX_DTVC_fnGetItemCode""")
                If SBOTools.SQL_ObjectExist("MG2S_DVT_vwMLT1", SBOTools.Sql_Object_Type.View) Then ADOcnSBO.Execute("drop view ""MG2S_DVT_vwMLT1""")

                ' isB1HVersion selects HANA SQLScript syntax: colon-prefixed parameters, an
                ' explicit RETURNS table shape and a BEGIN/END body. The other branch writes the
                ' same logic in T-SQL.
                If isB1HVersion Then
                    ' Resolves a code by priority: 0 for an exact OITM ItemCode, 1 for an item
                    ' whose alternate code column matches, and 2 for a reference row whose filter
                    ' column equals the input, which returns that row's U_Field71. TOP 1 after
                    ' ORDER BY Prio keeps the best match. Example: if 'A1' is both an ItemCode and
                    ' another item's alternate code, the priority 0 row wins and 'A1' comes back.
                    ' No match at all gives an empty result.
                    ADOcnSBO.Execute("CREATE FUNCTION ""SYMETIX_DTVC_fnGetItemCode"" (ItemCode nvarchar(100))  " & vbCrLf &
                                        "RETURNS Table (""ItemCode"" nvarchar(100))  " & vbCrLf &
                                        "LANGUAGE SQLSCRIPT    " & vbCrLf &
                                        "SQL SECURITY INVOKER AS    " & vbCrLf &
                                        "Begin   " & vbCrLf &
                                        "Return  " & vbCrLf &
                                        "SELECT TOP 1 ""ItemCode""  from (  " & vbCrLf &
                                        "Select 0 ""Prio"" , ""ItemCode"" from ""OITM"" where ""ItemCode"" = :ItemCode  " & vbCrLf &
                                        "union all  " & vbCrLf &
                                        "Select 1 , ""ItemCode"" from ""OITM"" where ""U_SYMETIX_DVT_ItemCode"" = :ItemCode  " & vbCrLf &
                                        "union all  " & vbCrLf &
                                        "Select 2 , ""U_Field71"" from ""@MG2S_DVT_OITM"" where " & Filter & " = :ItemCode  " & vbCrLf &
                                        ")V ORDER BY ""Prio"";  " & vbCrLf &
                                        "End")
                Else
                    ' T-SQL inline table-valued function with the same three priority levels.
                    ' Unlike the HANA form, its result column comes from the SELECT rather than
                    ' from a declared table shape.
                    ADOcnSBO.Execute("CREATE FUNCTION ""SYMETIX_DTVC_fnGetItemCode"" (@ItemCode nvarchar(100))  " & vbCrLf &
                                        "RETURNS Table " & vbCrLf &
                                        "AS    " & vbCrLf &
                                        "Return  " & vbCrLf &
                                        "SELECT TOP 1 ""ItemCode""  from (  " & vbCrLf &
                                        "Select 0 ""Prio"" , ""ItemCode"" from ""OITM"" where ""ItemCode"" = @ItemCode  " & vbCrLf &
                                        "union all  " & vbCrLf &
                                        "Select 1 , ""ItemCode"" from ""OITM"" where ""U_SYMETIX_DVT_ItemCode"" = @ItemCode  " & vbCrLf &
                                        "union all  " & vbCrLf &
                                        "Select 2 , ""U_Field71"" from ""@MG2S_DVT_OITM"" where " & Filter & " = @itemCode  " & vbCrLf &
                                        ")V ORDER BY ""Prio""")
                End If


                ' Combined item list. Every OITM row appears under its ItemCode. With
                ' InclBothCode, an item whose alternate code is set and differs from ItemCode
                ' appears a second time under that code. Reference rows are added only when their
                ' filter value matches neither an ItemCode nor an alternate code, so no code
                ' already known to OITM comes from both sources. Example: item X with alternate Y
                ' gives rows X and Y, and a reference row keyed Y is left out.
                ADOcnSBO.Execute("Create view ""MG2S_DVT_ListeArticles"" as Select 'OITM' as ""SOURCE"" ,  T0.""ItemCode"" ,  " & ColBOTHREF & " from OITM T0 " & vbCrLf & IIf(InclBothCode, "Union all " & vbCrLf & "Select 'OITM' as ""SOURCE"" ,  T0.""U_SYMETIX_DVT_ItemCode"" ,  " & ColBOTHREF & " from OITM T0 WHERE  COALESCE(""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(""U_SYMETIX_DVT_ItemCode"",'')<>""ItemCode"" " & vbCrLf, "") &
                                 "Union all " & vbCrLf &
                                 "Select 'REF' as ""SOURCE"" ,T0." & Filter & " ""ItemCode"" , " & ColONLYREF & " from ""@MG2S_DVT_OITM"" T0 left join OITM T1 on T0." & Filter & " = T1.""ItemCode"" left join OITM T2 on T0." & Filter & " =T2.""U_SYMETIX_DVT_ItemCode"" where T1.""ItemCode"" is null and T2.""ItemCode"" is null")

                ' Same three-part pattern for ITM10. A reference ITM10 row is tied to its
                ' reference item through U_ParentKey = Code of _DVT_OITM and takes its item code
                ' from that parent's filter column. It is dropped when that code exists in OITM as
                ' an ItemCode or an alternate code.
                ADOcnSBO.Execute("Create view ""MG2S_DVT_vwITM10"" as Select 'ITM10' as ""SOURCE"" , T0.""ItemCode"" ,  " & ColITM10_BOTHREF & " from ITM10 T0 " & vbCrLf & IIf(InclBothCode, "Union all " & vbCrLf & "Select 'ITM10' as ""SOURCE"" , T1.""U_SYMETIX_DVT_ItemCode"" ,  " & ColITM10_BOTHREF & " from ITM10 T0 INNER JOIN OITM T1 ON T0.""ItemCode""=T1.""ItemCode"" WHERE  COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>T1.""ItemCode"" " & vbCrLf, "") &
                                 "Union all " & vbCrLf &
                                 "Select 'REF' as ""SOURCE"" ,T10." & Filter & " ""ItemCode"" , " & ColITM10_ONLYREF & " from ""@MG2S_DVT_ITM10"" T0  INNER JOIN ""@MG2S_DVT_OITM"" T10 ON T0.""U_ParentKey""=T10.""Code"" left join OITM T2 on T10." & Filter & " = T2.""ItemCode""  left join OITM T3 on T10." & Filter & " =T3.""U_SYMETIX_DVT_ItemCode"" left join ITM10 T1 on T1.""ItemCode"" = T2.""ItemCode"" where T2.""ItemCode"" is null and  T3.""ItemCode"" is null" _
                                )

                ' Prices by item and list: ITM1 rows, then the alternate-code copies when
                ' InclBothCode is set, then reference prices. Reference rows fill the columns they
                ' lack with constants so the union lines up with ITM1. The second NOT IN excludes
                ' null alternate codes, because NOT IN against a list holding a null is never true
                ' and would drop every reference row. The special-price views below join this
                ' view, so it must exist before they are created.
                ADOcnSBO.Execute("CREATE VIEW ""MG2S_DVT_ListesPrix"" AS " & vbCrLf &
                                "SELECT 'ITM1' as ""SOURCE"", ""ItemCode"", ""PriceList"", ""Price"", ""Currency"", ""Ovrwritten"", ""Factor"", ""LogInstanc"", ""ObjType"" FROM ITM1 " & vbCrLf &
                                IIf(InclBothCode, "Union ALL" & vbCrLf & "SELECT 'ITM1' as ""SOURCE"", T1.""U_SYMETIX_DVT_ItemCode"", T0.""PriceList"", T0.""Price"", T0.""Currency"", T0.""Ovrwritten"", T0.""Factor"", T0.""LogInstanc"", T0.""ObjType"" FROM ITM1 T0 INNER JOIN OITM T1 on T0.""ItemCode""= T1.""ItemCode"" where  COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>T1.""ItemCode"" " & vbCrLf, "") & "UNION ALL" & vbCrLf &
                                "SELECT 'REF' as ""SOURCE"", " & Filter & " as ""ItemCode"", ""U_PriceList"", ""U_Price"", ""U_Currency"", 'Y',1,0,4 from ""@MG2S_DVT_ITM1"" T0 inner join ""@MG2S_DVT_OITM"" T1 ON T1.""Code""=T0.""U_ParentKey"" Where  T1." & Filter & " not in (SELECT ""ItemCode"" from OITM) and T1." & Filter & " not in (SELECT ""U_SYMETIX_DVT_ItemCode"" from OITM where ""U_SYMETIX_DVT_ItemCode"" is not null) ")

                ' Field translations of OITM, where OMLT.PK carries the item code and OLNG
                ' supplies the language short name. Reference translations come from the _DVT_MLT1
                ' table keyed by U_ItemCode rather than by Filter. They are kept only when that
                ' code matches no OITM ItemCode or alternate code.
                ADOcnSBO.Execute("CREATE VIEW ""MG2S_DVT_vwMLT1"" AS " & vbCrLf &
                                "SELECT 'MLT1' as ""SOURCE"", T0.""PK"" as ""ItemCode"", T0.""FieldAlias"", T2.""ShortName"" as ""LangCode"", T1.""Trans"" " & vbCrLf &
                                                "from OMLT T0  " & vbCrLf &
                                                "INNER JOIN MLT1 T1 On T1.""TranEntry"" = T0.""TranEntry"" " & vbCrLf &
                                                "INNER JOIN OLNG T2 On T1.""LangCode"" = T2.""Code"" " & vbCrLf &
                                                "WHERE T0.""TableName""='OITM' " & vbCrLf &
                                IIf(InclBothCode, "UNION ALL " & vbCrLf &
                                                "SELECT 'MLT1' as ""SOURCE"", T3.""U_SYMETIX_DVT_ItemCode"" as ""ItemCode"", T0.""FieldAlias"", T2.""ShortName"" as ""LangCode"", T1.""Trans"" " & vbCrLf &
                                                "from OMLT T0  " & vbCrLf &
                                                "INNER JOIN MLT1 T1 On T1.""TranEntry"" = T0.""TranEntry"" " & vbCrLf &
                                                "INNER JOIN OLNG T2 On T1.""LangCode"" = T2.""Code"" " & vbCrLf &
                                                "INNER JOIN OITM T3 ON T3.""ItemCode""=T0.""PK"" " & vbCrLf &
                                                "WHERE T0.""TableName""='OITM' and COALESCE(T3.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T3.""U_SYMETIX_DVT_ItemCode"",'')<>T3.""ItemCode"" " & vbCrLf, "") &
                                "UNION ALL  " & vbCrLf &
                                "SELECT 'REF' as ""SOURCE"", T0.""U_ItemCode"" as ""ItemCode"", T0.""U_FieldName"" ""FieldAlias"", T0.""U_LangCode"" as ""LangCode"", T0.""U_FieldValue"" " & vbCrLf &
                                "from ""@IXVINOR_DVT_MLT1"" T0  " & vbCrLf &
                                "LEFT JOIN OITM T1 ON T1.""ItemCode""=T0.""U_ItemCode"" " & vbCrLf &
                                "LEFT JOIN OITM T2 ON T2.""U_SYMETIX_DVT_ItemCode""=T0.""U_ItemCode"" " & vbCrLf &
                                "WHERE T2.""ItemCode"" is null and  T1.""ItemCode"" is null ")
            End If

            ' From here each object follows one pattern: a forced run drops it, then it is created
            ' only if absent. The three special-price views below embed InclBothCode when created,
            ' so a changed setting reaches them only on a forced run.
            If SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_COPY_SAP", SBOTools.Sql_Object_Type.Procedure) Then
                If pForce Then
                    ' Dropping here is what lets the creation step below run again with the
                    ' current definition.
                    ADOcnSBO.Execute("DROP Procedure ""MG2S_DVT_SPPRICE_COPY_SAP""")
                End If
            End If
            ' Copies the SAP special prices of one item and customer into the reference tables,
            ' replacing any reference copy already kept for that pair.
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_COPY_SAP", SBOTools.Sql_Object_Type.Procedure) Then
                If isB1HVersion Then
                    ' HANA form. The reference key is the item's alternate code when set,
                    ' otherwise its ItemCode. Rows are deleted child first (SPP2, then SPP1, then
                    ' OSPP), because each delete finds its rows through the parent. New keys
                    ' continue from MAX(U_ID)+1 per table, and ROW_NUMBER()-1 keeps them
                    ' consecutive: with a maximum of 7 and three SPP1 rows, the copies get 8, 9
                    ' and 10. Code, Name and U_ID all take that number. Quantity rows find their
                    ' new period row by FromDate within the new header.
                    ADOcnSBO.Execute("CREATE Procedure ""MG2S_DVT_SPPRICE_COPY_SAP""(in CardCode varchar(200) ,in ItemCode varchar(200))   " & vbCrLf &
                                    "LANGUAGE SQLSCRIPT AS   " & vbCrLf &
                                    "CodeOSPP integer ;  " & vbCrLf &
                                    "CodeSPP1 integer ;  " & vbCrLf &
                                    "CodeSPP2 integer ;  " & vbCrLf &
                                    "ItemCodeBaseRef  varchar(200) ;  " & vbCrLf &
                                    "Begin    " & vbCrLf &
                                    " " & vbCrLf &
                                    "SELECT case when COALESCE(""U_SYMETIX_DVT_ItemCode"",'')<>'' then ""U_SYMETIX_DVT_ItemCode"" else ""ItemCode"" end into ItemCodeBaseRef from OITM Where ""ItemCode"" = :ItemCode ;  " & vbCrLf &
                                    " " & vbCrLf &
                                    "DELETE FROM ""@MG2S_DVT_SPP2"" Where U_SPP1_ID in(SELECT ""Code"" from ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID"" in (Select ""Code"" from ""@MG2S_DVT_OSPP"" Where ""U_ItemCode"" = :ItemCodeBaseRef  and ""U_CardCode""=:CardCode)) ;  " & vbCrLf &
                                    "DELETE FROM ""@MG2S_DVT_SPP1"" where U_OSPP_ID in (Select ""Code"" from ""@MG2S_DVT_OSPP"" Where ""U_ItemCode"" = :ItemCodeBaseRef  and ""U_CardCode""=:CardCode) ;  " & vbCrLf &
                                    "DELETE FROM ""@MG2S_DVT_OSPP"" Where ""U_ItemCode"" = :ItemCodeBaseRef  and ""U_CardCode""=:CardCode ;  " & vbCrLf &
                                    "  " & vbCrLf &
                                    "SELECT coalesce(Max(""U_ID""), 0) + 1 into CodeOSPP from ""@MG2S_DVT_OSPP"" ;  " & vbCrLf &
                                    "SELECT coalesce(Max(""U_ID""), 0) + 1 into CodeSPP1 from ""@MG2S_DVT_SPP1"" ;  " & vbCrLf &
                                    "SELECT coalesce(Max(""U_ID""), 0) + 1 into CodeSPP2 from ""@MG2S_DVT_SPP2"" ;  " & vbCrLf &
                                    "  " & vbCrLf &
                                    "INSERT INTO ""@MG2S_DVT_OSPP""(""Code"",""Name"",""U_ID"",""U_ItemCode"",""U_CardCode"",""U_ListNum"",""U_Price"",""U_Currency"",""U_Discount"",""U_AutoUpdate"")   " & vbCrLf &
                                    "Select :CodeOSPP, :CodeOSPP,:CodeOSPP, :ItemCodeBaseRef,""CardCode"",""ListNum"",""Price"",""Currency"",""Discount"", OSPP.""AutoUpdt"" from OSPP    " & vbCrLf &
                                    "Where ""ItemCode"" =:ItemCode and ""CardCode"" = :CardCode ;  " & vbCrLf &
                                    "  " & vbCrLf &
                                    "INSERT INTO ""@MG2S_DVT_SPP1"" (""Code"",""Name"",""U_ID"",""U_OSPP_ID"",""U_ListNum"",""U_Price"",""U_Currency"",""U_Discount"",""U_FromDate"",""U_ToDate"",""U_AutoUpdate"")   " & vbCrLf &
                                    "Select :CodeSPP1 + ROW_NUMBER () Over (Order by (""ItemCode""))-1, :CodeSPP1+ROW_NUMBER () Over (Order by (""ItemCode""))-1, :CodeSPP1+ROW_NUMBER () Over (Order by (""ItemCode""))-1,    " & vbCrLf &
                                    ":CodeOSPP, ""ListNum"" , ""Price"", ""Currency"" , ""Discount"", ""FromDate"", ""ToDate"" , ""AutoUpdt""   from SPP1    " & vbCrLf &
                                    "Where ""ItemCode"" =:ItemCode and ""CardCode"" = :CardCode ;  " & vbCrLf &
                                    "  " & vbCrLf &
                                    "INSERT INTO ""@MG2S_DVT_SPP2"" (""Code"",""Name"",""U_ID"",""U_SPP1_ID"",""U_Amount"",""U_Price"",""U_Currency"",""U_Discount"")   " & vbCrLf &
                                    "Select :CodeSPP2 + ROW_NUMBER () Over (Order by (V.ID_SPP1))-1, :CodeSPP2+ROW_NUMBER () Over (Order by (V.""ID_SPP1""))-1,  :CodeSPP2+ROW_NUMBER () Over (Order by (V.""ID_SPP1""))-1,    " & vbCrLf &
                                    "V.""ID_SPP1"", V.""Amount"", V.""Price"", V.""Currency"", V.""Discount""    " & vbCrLf &
                                    "from (   " & vbCrLf &
                                    "SELECT T1.""Code"" ""ID_SPP1"", SPP2.""Amount"" , SPP2.""Price"" , SPP2.""Currency"" , SPP2.""Discount""   " & vbCrLf &
                                    "FROM SPP2    " & vbCrLf &
                                    "INNER JOIN SPP1 on SPP2.""SPP1LNum"" = SPP1.""LINENUM"" and SPP2.""ItemCode"" = SPP1.""ItemCode"" and SPP2.""CardCode"" =SPP1.""CardCode""    " & vbCrLf &
                                    "INNER JOIN ""@MG2S_DVT_SPP1"" T1 on SPP1.""FromDate"" = T1.""U_FromDate"" and T1.""U_OSPP_ID"" = :CodeOSPP   " & vbCrLf &
                                    "Where SPP1.""ItemCode"" =:ItemCode and SPP1.""CardCode"" = :CardCode   " & vbCrLf &
                                    ") V ;  " & vbCrLf &
                                    "END ;")
                Else
                    ' Same copy, written in T-SQL. @ItemCodeBaseRef takes U_SYMETIX_DVT_ItemCode when
                    ' that value is not empty, and the item code otherwise.
                    ADOcnSBO.Execute("CREATE Procedure [dbo].[MG2S_DVT_SPPRICE_COPY_SAP](@CardCode nvarchar(max) , @ItemCode nvarchar(max)) " & vbCrLf &
                                    "as  " & vbCrLf &
                                    "Begin  " & vbCrLf &
                                    "DECLARE @ItemCodeBaseRef as nvarchar(200)" & vbCrLf &
                                    "SELECT @ItemCodeBaseRef= case when COALESCE(U_SYMETIX_DVT_ItemCode,'')<>'' then U_SYMETIX_DVT_ItemCode else ItemCode end from OITM Where ItemCode = @ItemCode " & vbCrLf &
                                    "DELETE FROM [@MG2S_DVT_SPP2] Where U_SPP1_ID in(SELECT Code from [@MG2S_DVT_SPP1] where U_OSPP_ID in (Select Code from [@MG2S_DVT_OSPP] Where U_ItemCode = @ItemCodeBaseRef  and U_CardCode=@CardCode)) " & vbCrLf &
                                    "DELETE FROM [@MG2S_DVT_SPP1] where U_OSPP_ID in (Select Code from [@MG2S_DVT_OSPP] Where U_ItemCode = @ItemCodeBaseRef  and U_CardCode=@CardCode) " & vbCrLf &
                                    "DELETE FROM [@MG2S_DVT_OSPP] Where U_ItemCode = @ItemCodeBaseRef  and U_CardCode=@CardCode " & vbCrLf &
                                    "Declare @CodeOSPP as integer " & vbCrLf &
                                    "Declare @CodeSPP1 as integer " & vbCrLf &
                                    "Declare @CodeSPP2 as integer " & vbCrLf &
                                    "SELECT @CodeOSPP = coalesce(Max(U_Id), 0) + 1 from [@MG2S_DVT_OSPP] " & vbCrLf &
                                    "SELECT @CodeSPP1 = coalesce(Max(U_Id), 0) + 1 from [@MG2S_DVT_SPP1] " & vbCrLf &
                                    "SELECT @CodeSPP2 = coalesce(Max(U_Id), 0) + 1 from [@MG2S_DVT_SPP2] " & vbCrLf &
                                    "INSERT INTO [dbo].[@MG2S_DVT_OSPP]([Code],[Name],U_Id,[U_ItemCode],[U_CardCode],[U_ListNum],[U_Price],[U_Currency],[U_Discount],[U_AutoUpdate]) " & vbCrLf &
                                    "Select @CodeOSPP, @CodeOSPP,@CodeOSPP,@ItemCodeBaseRef,[CardCode],[ListNum],[Price],[Currency],[Discount], OSPP.AutoUpdt from OSPP  " & vbCrLf &
                                    "Where ItemCode =@ItemCode and CardCode = @CardCode " & vbCrLf &
                                    "INSERT INTO [dbo].[@MG2S_DVT_SPP1] ([Code],[Name],U_Id,[U_OSPP_ID],[U_ListNum],[U_Price],[U_Currency],[U_Discount],[U_FromDate],[U_ToDate],[U_AutoUpdate]) " & vbCrLf &
                                    "Select @CodeSPP1 +ROW_NUMBER () Over (Order by (ItemCode))-1, @CodeSPP1+ROW_NUMBER () Over (Order by (ItemCode))-1, @CodeSPP1+ROW_NUMBER () Over (Order by (ItemCode))-1,  " & vbCrLf &
                                    "@CodeOSPP, ListNum , Price, Currency , Discount, FromDate, ToDate , AutoUpdt   from SPP1  " & vbCrLf &
                                    "Where ItemCode =@ItemCode and CardCode = @CardCode " & vbCrLf &
                                    "INSERT INTO [dbo].[@MG2S_DVT_SPP2] ([Code],[Name],U_Id,[U_SPP1_ID],[U_Amount],[U_Price],[U_Currency],[U_Discount]) " & vbCrLf &
                                    "Select @CodeSPP2 +ROW_NUMBER () Over (Order by (V.ID_SPP1))-1, @CodeSPP2+ROW_NUMBER () Over (Order by (V.ID_SPP1))-1,  @CodeSPP2+ROW_NUMBER () Over (Order by (V.ID_SPP1))-1,  " & vbCrLf &
                                    "V.ID_SPP1, V.Amount, V.Price, V.Currency, V.Discount  " & vbCrLf &
                                    "from ( " & vbCrLf &
                                    "SELECT T1.Code ID_SPP1, SPP2.Amount , SPP2.Price , SPP2.Currency , SPP2.Discount  " & vbCrLf &
                                    "FROM SPP2  " & vbCrLf &
                                    "INNER JOIN SPP1 on SPP2.SPP1LNum = SPP1.LINENUM and SPP2.ItemCode = SPP1.ItemCode and SPP2.CardCode =SPP1.CardCode  " & vbCrLf &
                                    "INNER JOIN [@MG2S_DVT_SPP1] T1 on SPP1.FromDate = T1.U_FromDate and T1.U_OSPP_ID = @CodeOSPP " & vbCrLf &
                                    "Where SPP1.ItemCode =@ItemCode and SPP1.CardCode = @CardCode " & vbCrLf &
                                    ") V " & vbCrLf &
                                    "End ")
                End If
            End If

            ' Same drop-if-forced step, for the header upsert procedure.
            If SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_OSPP_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP Procedure ""MG2S_DVT_SPPRICE_OSPP_ADD""")
                End If
            End If
            ' Upserts one special-price header, keyed by item code and customer code.
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_OSPP_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If isB1HVersion Then
                    ' HANA form. A value of -1 for ListNum, Price or Discount, and an empty
                    ' Currency or AutoUpdate, become null first, so callers can pass them to mean
                    ' unchanged. nullif also treats a highest U_ID of 0 as no header. A new header
                    ' takes MAX(U_ID)+1, and AutoUpdate defaults to N. An existing header keeps
                    ' every column whose argument is null, through coalesce. Example: Price -1 and
                    ' Discount 5 on an existing header changes only the discount.
                    ADOcnSBO.Execute("CREATE Procedure ""MG2S_DVT_SPPRICE_OSPP_ADD""(ItemCode nvarchar(250) , CardCode  nvarchar(250), ListNum int , Price numeric (19,6), Currency nvarchar(100), Discount numeric (19,6), AutoUpdate char(1))   " & vbCrLf &
                                        "LANGUAGE SQLSCRIPT AS   " & vbCrLf &
                                        "CodeOSPP nvarchar(100)   ;   " & vbCrLf &
                                        "Begin    " & vbCrLf &
                                        "SELECT nullif(ListNum,-1.0) , nullif(Price,-1.0) , nullif(Currency,'') , nullif(Discount,-1.0) , nullif(AutoUpdate,'') into ListNum , Price , Currency , Discount , AutoUpdate from dummy;" & vbCrLf &
                                        "SELECT nullif(max(""U_ID""),0) into  CODEOSPP from ""@MG2S_DVT_OSPP""  where ""U_ItemCode"" = :ItemCode and ""U_CardCode"" = :CardCode;  " & vbCrLf &
                                        "If CODEOSPP is null  THEN " & vbCrLf &
                                        vbTab & "SELECT coalesce(Max(""U_ID""), 0) +1 into  CODEOSPP from ""@MG2S_DVT_OSPP"" ;   " & vbCrLf &
                                        vbTab & "INSERT INTO ""@MG2S_DVT_OSPP""(""Code"",""Name"",""U_ID"", ""U_ItemCode"",""U_CardCode"",""U_ListNum"",""U_Price"",""U_Currency"",""U_Discount"",""U_AutoUpdate"")   " & vbCrLf &
                                        vbTab & "Values (:CODEOSPP, :CODEOSPP, :CODEOSPP,:ItemCode, :CardCode, :ListNum, :Price, :Currency, :Discount, coalesce(:AutoUpdate,'N'))  ; " & vbCrLf &
                                        "else   " & vbCrLf &
                                        vbTab & "Update ""@MG2S_DVT_OSPP""   " & vbCrLf &
                                        vbTab & "Set ""U_ListNum"" = coalesce(:ListNum, ""U_ListNum"") ,   " & vbCrLf &
                                        vbTab & vbTab & """U_Price""= coalesce(:Price  , ""U_Price""),   " & vbCrLf &
                                        vbTab & vbTab & """U_Currency""= coalesce(:Currency  , ""U_Currency""),   " & vbCrLf &
                                        vbTab & vbTab & """U_Discount""= coalesce(:Discount  , ""U_Discount""),   " & vbCrLf &
                                        vbTab & vbTab & """U_AutoUpdate""=coalesce(:AutoUpdate , ""U_AutoUpdate"")   " & vbCrLf &
                                        vbTab & "Where ""U_ItemCode"" = :ItemCode and ""U_CardCode"" = :CardCode  ; " & vbCrLf &
                                        "END IF; " & vbCrLf &
                                        "End ;")
                Else
                    ' T-SQL form. No -1 or empty-string mapping is done, so only real nulls leave
                    ' a column unchanged. The next key is computed before the existence test and
                    ' is used only on the insert branch.
                    ADOcnSBO.Execute("CREATE Procedure [dbo].[MG2S_DVT_SPPRICE_OSPP_ADD](@ItemCode nvarchar(250) , @CardCode  nvarchar(250), @ListNum int , @Price numeric (19,6), @Currency nvarchar(100), @Discount numeric (19,6), @AutoUpdate char(1)) " & vbCrLf &
                                    "as  " & vbCrLf &
                                    "Begin  " & vbCrLf &
                                    "Declare @CODEOSPP as nvarchar(100) " & vbCrLf &
                                    "SELECT @CODEOSPP = coalesce(Max(U_Id), 0) +1 from [@MG2S_DVT_OSPP]  " & vbCrLf &
                                    "If not Exists(Select 1 From [@MG2S_DVT_OSPP] where U_ItemCode = @ItemCode and U_CardCode = @CardCode ) " & vbCrLf &
                                    vbTab & "INSERT INTO [dbo].[@MG2S_DVT_OSPP]([Code],[Name],U_Id, [U_ItemCode],[U_CardCode],[U_ListNum],[U_Price],[U_Currency],[U_Discount],[U_AutoUpdate]) " & vbCrLf &
                                    vbTab & "Values (@CODEOSPP, @CODEOSPP, @CODEOSPP,@ItemCode, @CardCode, @ListNum, @Price, @Currency, @Discount, coalesce(@AutoUpdate,'N')) " & vbCrLf &
                                    "else " & vbCrLf &
                                    vbTab & "Update [dbo].[@MG2S_DVT_OSPP] " & vbCrLf &
                                    vbTab & "Set [U_ListNum] = coalesce(@ListNum, [U_ListNum]) , " & vbCrLf &
                                    vbTab & vbTab & "[U_Price]= coalesce(@Price  , [U_Price]), " & vbCrLf &
                                    vbTab & vbTab & "[U_Currency]= coalesce(@Currency  , [U_Currency]), " & vbCrLf &
                                    vbTab & vbTab & "[U_Discount]= coalesce(@Discount  , [U_Discount]), " & vbCrLf &
                                    vbTab & vbTab & "[U_AutoUpdate]=coalesce(@AutoUpdate , [U_AutoUpdate]) " & vbCrLf &
                                    vbTab & "Where U_ItemCode = @ItemCode and U_CardCode = @CardCode " & vbCrLf &
                                    "End ")
                End If
            End If

            If SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_SPP1_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP Procedure ""MG2S_DVT_SPPRICE_SPP1_ADD""")
                End If
            End If
            ' Upserts one price period under an existing header, matched on the header Code and
            ' FromDate.
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_SPP1_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If isB1HVersion Then
                    ' HANA form. Besides the -1 and empty-string mappings, a FromDate or ToDate
                    ' equal to the cast date literal becomes null. The header Code is looked up
                    ' from item and customer, and the period is then matched on that header and
                    ' FromDate. A null FromDate equals nothing, so such a call takes the insert
                    ' branch. The update branch never changes FromDate, since it is the match key,
                    ' and it keeps columns whose argument is null.
                    ADOcnSBO.Execute("CREATE Procedure ""MG2S_DVT_SPPRICE_SPP1_ADD""(ItemCode nvarchar(250) , CardCode  nvarchar(250), ListNum int , Price numeric (19,6), Currency nvarchar(100), Discount numeric (19,6), FromDate Datetime,ToDate datetime, AutoUpdate char(1))  " & vbCrLf &
                                        "LANGUAGE SQLSCRIPT AS " & vbCrLf &
                                        "CodeOSPP nvarchar(100)   ; " & vbCrLf &
                                        "CodeSPP1 nvarchar(100)   ; " & vbCrLf &
                                        "Begin   " & vbCrLf &
                                        "SELECT nullif(ListNum,-1.0) , nullif(Price,-1.0) , nullif(Currency,'') , nullif(Discount,-1.0) ,  nullif(FromDate,cast('18991231' as datetime)),nullif(ToDate,cast('18991231' as datetime)) , nullif(AutoUpdate,'') into ListNum , Price , Currency , Discount ,FromDate ,ToDate, AutoUpdate from dummy;" & vbCrLf &
                                        "Select ""Code"" into CODEOSPP from ""@MG2S_DVT_OSPP"" where ""U_ItemCode"" =:ItemCode and ""U_CardCode"" = :CardCode  ;" & vbCrLf &
                                        "CODESPP1:=null;  " & vbCrLf &
                                        "SELECT nullif(max(""U_ID""),0) into CODESPP1 from ""@MG2S_DVT_SPP1""  where ""U_OSPP_ID"" = :CodeOSPP and ""U_FromDate"" = :FromDate;" & vbCrLf &
                                        "If :CODESPP1 is null  THEN" & vbCrLf &
                                        " " & vbTab & "SELECT coalesce(Max(""U_ID""), 0) +1 into CODESPP1 from ""@MG2S_DVT_SPP1"";" & vbCrLf &
                                        vbTab & "INSERT INTO ""@MG2S_DVT_SPP1"" (""Code"",""Name"",""U_ID"", ""U_OSPP_ID"",""U_ListNum"",""U_Price"",""U_Currency"",""U_Discount"",""U_FromDate"",""U_ToDate"",""U_AutoUpdate"")  " & vbCrLf &
                                        vbTab & "Values (:CODESPP1, :CODESPP1,:CODESPP1,:CodeOSPP, :ListNum, :Price, :Currency, :Discount, :FromDate, :ToDate, coalesce(:AutoUpdate,'N'))  ;" & vbCrLf &
                                        "else  " & vbCrLf &
                                        vbTab & "Update ""@MG2S_DVT_SPP1""  " & vbCrLf &
                                        vbTab & "Set ""U_ListNum""=coalesce(:ListNum, ""U_ListNum""),  " & vbCrLf &
                                        vbTab & vbTab & """U_Price""=coalesce(:Price, ""U_Price""),  " & vbCrLf &
                                        vbTab & vbTab & """U_Currency""=coalesce(:Currency, ""U_Currency""),  " & vbCrLf &
                                        vbTab & vbTab & """U_Discount""=coalesce(:Discount, ""U_Discount""),  " & vbCrLf &
                                        vbTab & vbTab & """U_ToDate""=coalesce(:ToDate, ""U_ToDate""),  " & vbCrLf &
                                        vbTab & vbTab & """U_AutoUpdate""=coalesce(:AutoUpdate, ""U_AutoUpdate"")  " & vbCrLf &
                                        vbTab & "Where ""U_OSPP_ID"" = :CodeOSPP and ""U_FromDate"" = :FromDate  ;" & vbCrLf &
                                        "END IF ; " & vbCrLf &
                                        "End ;")
                Else
                    ' T-SQL form: same lookup and upsert without the value mapping. A new period
                    ' takes MAX(U_Id)+1 of the period table.
                    ADOcnSBO.Execute("CREATE Procedure [dbo].[MG2S_DVT_SPPRICE_SPP1_ADD](@ItemCode nvarchar(250) , @CardCode  nvarchar(250), @ListNum int , @Price numeric (19,6), @Currency nvarchar(100), @Discount numeric (19,6), @FromDate Datetime, @ToDate datetime, @AutoUpdate char(1)) " & vbCrLf &
                                    "as  " & vbCrLf &
                                    "Begin  " & vbCrLf &
                                    "Declare @CODEOSPP as nvarchar(100) " & vbCrLf &
                                    "Select @CODEOSPP= Code from [@MG2S_DVT_OSPP] where U_ItemCode =@ItemCode and U_CardCode = @CardCode " & vbCrLf &
                                    "Declare @CODESPP1 as integer  " & vbCrLf &
                                    "SELECT @CODESPP1 = coalesce(Max(U_Id), 0) +1 from [@MG2S_DVT_SPP1]  " & vbCrLf &
                                    "If not Exists(Select 1 From [@MG2S_DVT_SPP1] where [U_OSPP_ID] = @CodeOSPP and [U_FromDate] = @FromDate ) " & vbCrLf &
                                    vbTab & "INSERT INTO [dbo].[@MG2S_DVT_SPP1] ([Code],[Name],U_Id, [U_OSPP_ID],[U_ListNum],[U_Price],[U_Currency],[U_Discount],[U_FromDate],[U_ToDate],[U_AutoUpdate]) " & vbCrLf &
                                    vbTab & "Values (@CODESPP1, @CODESPP1,@CODESPP1,@CodeOSPP, @ListNum, @Price, @Currency, @Discount, @FromDate, @ToDate, coalesce(@AutoUpdate,'N')) " & vbCrLf &
                                    "else " & vbCrLf &
                                    vbTab & "Update [dbo].[@MG2S_DVT_SPP1] " & vbCrLf &
                                    vbTab & "Set [U_ListNum]=coalesce(@ListNum, [U_ListNum]), " & vbCrLf &
                                    vbTab & vbTab & "[U_Price]=coalesce(@Price, [U_Price]), " & vbCrLf &
                                    vbTab & vbTab & "[U_Currency]=coalesce(@Currency, [U_Currency]), " & vbCrLf &
                                    vbTab & vbTab & "[U_Discount]=coalesce(@Discount, [U_Discount]), " & vbCrLf &
                                    vbTab & vbTab & "[U_ToDate]=coalesce(@ToDate, [U_ToDate]), " & vbCrLf &
                                    vbTab & vbTab & "[U_AutoUpdate]=coalesce(@AutoUpdate, [U_AutoUpdate]) " & vbCrLf &
                                    vbTab & "Where [U_OSPP_ID] = @CodeOSPP and [U_FromDate] = @FromDate " & vbCrLf &
                                    "End ")
                End If
            End If

            If SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_SPP2_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP Procedure ""MG2S_DVT_SPPRICE_SPP2_ADD""")
                End If
            End If
            ' Upserts one quantity break by walking from the header (item, customer) to the period
            ' (header, FromDate) to the break (period, Amount).
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_SPPRICE_SPP2_ADD", SBOTools.Sql_Object_Type.Procedure) Then
                If isB1HVersion Then
                    ' HANA form. FromDate equal to the cast date literal, -1 for Amount, Price or
                    ' Discount, and an empty Currency become null. An Amount of -1 therefore
                    ' matches no break and leads to the insert branch. The update branch changes
                    ' only price, currency and discount, because Amount and the period link form
                    ' the match key.
                    ADOcnSBO.Execute("CREATE Procedure ""MG2S_DVT_SPPRICE_SPP2_ADD""(ItemCode nvarchar(250) , CardCode  nvarchar(250), FromDate Datetime,  Amount numeric (19,6), Price numeric (19,6), Currency nvarchar(100), Discount numeric (19,6))  " & vbCrLf &
                                        "LANGUAGE SQLSCRIPT AS " & vbCrLf &
                                        "CodeOSPP nvarchar(100)   ; " & vbCrLf &
                                        "CodeSPP1 nvarchar(100)   ; " & vbCrLf &
                                        "CodeSPP2 nvarchar(100)   ; " & vbCrLf &
                                        "Begin   " & vbCrLf &
                                        vbCrLf &
                                        "SELECT nullif(FromDate,cast('18991231' as datetime)),nullif(Amount,-1.0) , nullif(Price,-1.0), nullif(Currency,''),nullif(Discount,-1.0) into FromDate,Amount , Price, Currency,Discount from dummy;" & vbCrLf &
                                        "Select ""Code"" into CODEOSPP from ""@MG2S_DVT_OSPP"" where ""U_ItemCode"" =:ItemCode and ""U_CardCode"" = :CardCode ;" & vbCrLf &
                                        "SELECT ""Code"" into CODESPP1 from ""@MG2S_DVT_SPP1"" where ""U_OSPP_ID"" = :CODEOSPP and ""U_FromDate"" = :FromDate ;" & vbCrLf &
                                        "SELECT nullif(max(""U_ID""),0) into CODESPP2 from ""@MG2S_DVT_SPP2""  where ""U_SPP1_ID"" = :CodeSPP1 and ""U_Amount"" = :Amount;" & vbCrLf &
                                        "If :CODESPP2 is null THEN" & vbCrLf &
                                        vbTab & "SELECT coalesce(Max(""U_ID""), 0) +1 into CODESPP2 from ""@MG2S_DVT_SPP2"";" & vbCrLf &
                                        vbTab & "INSERT INTO ""@MG2S_DVT_SPP2"" (""Code"",""Name"",U_Id, ""U_SPP1_ID"",""U_Amount"",""U_Price"",""U_Currency"",""U_Discount"") " & vbCrLf &
                                        vbTab & "Values (:CODESPP2, :CODESPP2,:CODESPP2,:CODESPP1, :Amount, :Price, :Currency, :Discount) ;" & vbCrLf &
                                        "else " & vbCrLf &
                                        vbTab & "Update ""@MG2S_DVT_SPP2"" " & vbCrLf &
                                        vbTab & "Set ""U_Price""=coalesce(:Price, ""U_Price""), " & vbCrLf &
                                        vbTab & vbTab & """U_Currency""=coalesce(:Currency, ""U_Currency""), " & vbCrLf &
                                        vbTab & vbTab & """U_Discount""=coalesce(:Discount, ""U_Discount"") " & vbCrLf &
                                        vbTab & " where ""U_SPP1_ID"" = :CODESPP1 and ""U_Amount"" = :Amount ;" & vbCrLf &
                                        "End If;" & vbCrLf &
                                        "End;")
                Else
                    ' T-SQL form with the same three-step lookup; parameters are used exactly as
                    ' passed.
                    ADOcnSBO.Execute("CREATE Procedure [dbo].[MG2S_DVT_SPPRICE_SPP2_ADD](@ItemCode nvarchar(250) , @CardCode  nvarchar(250), @FromDate Datetime,  @Amount numeric (19,6), @Price numeric (19,6), @Currency nvarchar(100), @Discount numeric (19,6)) " & vbCrLf &
                                        "as  " & vbCrLf &
                                        "Begin  " & vbCrLf &
                                        "Declare @CODEOSPP as nvarchar(100) " & vbCrLf &
                                        "Select @CODEOSPP= Code from [@MG2S_DVT_OSPP] where U_ItemCode =@ItemCode and U_CardCode = @CardCode" & vbCrLf &
                                        "Declare @CODESPP1 as nvarchar(100) " & vbCrLf &
                                        "SELECT @CODESPP1 = Code from [@MG2S_DVT_SPP1] where U_OSPP_ID = @CODEOSPP and U_FromDate = @FromDate" & vbCrLf &
                                        "Declare @CODESPP2 as integer " & vbCrLf &
                                        "SELECT @CODESPP2 = coalesce(Max(U_Id), 0) +1 from [@MG2S_DVT_SPP2] " & vbCrLf &
                                        "If not Exists(Select 1 From [@MG2S_DVT_SPP2] where [U_SPP1_ID] = @CODESPP1 and [U_Amount] = @Amount)" & vbCrLf &
                                        vbTab & "INSERT INTO [dbo].[@MG2S_DVT_SPP2] ([Code],[Name],U_Id, [U_SPP1_ID],[U_Amount],[U_Price],[U_Currency],[U_Discount])" & vbCrLf &
                                        vbTab & "Values (@CODESPP2, @CODESPP2,@CODESPP2,@CODESPP1, @Amount, @Price, @Currency, @Discount)" & vbCrLf &
                                        "else" & vbCrLf &
                                        vbTab & "Update [@MG2S_DVT_SPP2]" & vbCrLf &
                                        vbTab & "Set [U_Price]=coalesce(@Price, [U_Price])," & vbCrLf &
                                        vbTab & vbTab & "[U_Currency]=coalesce(@Currency, [U_Currency])," & vbCrLf &
                                        vbTab & vbTab & "[U_Discount]=coalesce(@Discount, [U_Discount])" & vbCrLf &
                                        vbTab & " where [U_SPP1_ID] = @CODESPP1 and [U_Amount] = @Amount" & vbCrLf &
                                        "End")
                End If
            End If


            ' Dropped on forced runs only. This view and the two after it read ListesPrix, which
            ' is rebuilt above whenever a filter column exists.
            If SBOTools.SQL_ObjectExist("MG2S_DVT_vwOSPP", SBOTools.Sql_Object_Type.View) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP view ""MG2S_DVT_vwOSPP""")
                End If
            End If
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_vwOSPP", SBOTools.Sql_Object_Type.View) Then
                ' Special-price headers: OSPP rows, their alternate-code copies when InclBothCode
                ' is set, and reference headers whose item code matches no OITM ItemCode or
                ' alternate code. For a reference row with AutoUpdate Y and a list number, price
                ' or discount comes from the ListesPrix price. Example: list 200, price 0 and
                ' discount 10 give 200*(1-10/100) = 180; list 200 and price 150 give a discount of
                ' (1-150/200)*100 = 25. An empty currency falls back to the OADM main currency,
                ' and Expand is Y when a reference period points at the header.
                ADOcnSBO.Execute("CREATE View ""MG2S_DVT_vwOSPP"" as   " & vbCrLf &
                                "select 'SAP' as ""SOURCE"", ""ItemCode"" , ""CardCode"", ""Price"", ""Currency"", ""Discount"", ""ListNum"" , ""AutoUpdt"" , ""EXPAND"", ""SrcPrice"" from OSPP   " & vbCrLf &
                                IIf(InclBothCode, "Union ALL " & vbCrLf & " select 'SAP' as ""SOURCE"", T1.""U_SYMETIX_DVT_ItemCode"" , T0.""CardCode"", T0.""Price"", T0.""Currency"", T0.""Discount"", T0.""ListNum"" , T0.""AutoUpdt"" , T0.""EXPAND"", T0.""SrcPrice"" from OSPP T0 INNER JOIN OITM T1 on T0.""ItemCode""= T1.""ItemCode"" where  COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>T1.""ItemCode""    " & vbCrLf, "") &
                                "union all    " & vbCrLf &
                                "select 'REF' , T0.""U_ItemCode"" , T0.""U_CardCode"",   " & vbCrLf &
                                "-- On Recalcule le prix si AutoUpdate = 'Y' et prix non définis.  " & vbCrLf &
                                "CASE WHEN T0.""U_AutoUpdate"" ='Y' and coalesce(T0.""U_ListNum"",0) <>0 and coalesce(T0.""U_Price"",0)=0 and coalesce(T2.""Price"",0)<>0 then coalesce(T2.""Price"",0)*(1-(coalesce(T0.""U_Discount"",0.0)/100)) else coalesce(T0.""U_Price"",0) end,   " & vbCrLf &
                                "case when coalesce(T0.""U_Currency"",'')='' then OADM.""MainCurncy"" else T0.""U_Currency"" end ,   " & vbCrLf &
                                "-- On Recalcule la remise si AutoUpdate = 'Y' et prix définis.  " & vbCrLf &
                                "CASE WHEN T0.""U_AutoUpdate"" ='Y' and coalesce(T0.""U_ListNum"",0) <>0 and coalesce(T0.""U_Price"",0)<>0 and coalesce(T2.""Price"",0)<>0 then (1-(coalesce(T0.""U_Price"",0.0)/coalesce(T2.""Price"",0.0)))*100 else coalesce(T0.""U_Discount"",0) end,   " & vbCrLf &
                                "coalesce(T0.""U_ListNum"",0) , T0.""U_AutoUpdate"" ,   " & vbCrLf &
                                "Case when V.""U_OSPP_ID"" is null then 'N' else 'Y' end as ""Expand"" , 0    " & vbCrLf &
                                "from ""@MG2S_DVT_OSPP"" T0   " & vbCrLf &
                                "Left Join OITM on OITM.""ItemCode"" = T0.""U_ItemCode"" or OITM.""U_SYMETIX_DVT_ItemCode"" = T0.""U_ItemCode""   " & vbCrLf &
                                "left Join (Select ""U_OSPP_ID"" from  ""@MG2S_DVT_SPP1"" group by ""U_OSPP_ID"") V on V.""U_OSPP_ID"" = T0.""Code""    " & vbCrLf &
                                "left Join ""MG2S_DVT_ListesPrix"" T2 on T2.""PriceList"" = coalesce(T0.""U_ListNum"",0) and T2.""ItemCode"" = T0.""U_ItemCode""    " & vbCrLf &
                                "cross join OADM   " & vbCrLf &
                                "where OITM.""ItemCode"" is null  ")
            End If

            If SBOTools.SQL_ObjectExist("MG2S_DVT_vwSPP1", SBOTools.Sql_Object_Type.View) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP view ""MG2S_DVT_vwSPP1""")
                End If
            End If
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_vwSPP1", SBOTools.Sql_Object_Type.View) Then
                ' Price periods, built the same way from SPP1 and from reference periods joined to
                ' their header. LINENUM is cast to text so SAP's numeric line numbers and the
                ' reference period Code share one column. Price and discount follow the header
                ' rules but use the period's own list, price and discount. Expand is Y when
                ' quantity breaks exist for the period, and SrcPrice is not carried here.
                ADOcnSBO.Execute("CREATE View ""MG2S_DVT_vwSPP1"" as   " & vbCrLf &
                                "Select  'SAP' as ""SOURCE"", ""ItemCode"" , ""CardCode"" , cast(""LINENUM"" as nvarchar(30)) ""LINENUM"", ""Price"", ""Currency"" , ""Discount"" , ""ListNum"" , ""FromDate"" , ""ToDate"" , ""AutoUpdt"" , ""Expand"" from SPP1  " & vbCrLf &
                                IIf(InclBothCode, "Union ALL  " & vbCrLf &
                                                " Select  'SAP' as ""SOURCE"", T1.""U_SYMETIX_DVT_ItemCode""  , T0.""CardCode"" , cast(T0.""LINENUM"" as nvarchar(30)) ""LINENUM"", T0.""Price"", T0.""Currency"" , T0.""Discount"" , T0.""ListNum"" , T0.""FromDate"" , T0.""ToDate"" , T0.""AutoUpdt"" , T0.""Expand"" from SPP1   T0 INNER JOIN OITM T1 on T0.""ItemCode""= T1.""ItemCode"" where  COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>T1.""ItemCode""    " & vbCrLf, "") &
                                "union ALL  " & vbCrLf &
                                "Select  'REF', T0.""U_ItemCode"" , T0.""U_CardCode"" ,   " & vbCrLf &
                                "T1.""Code""  ,   " & vbCrLf &
                                 " -- On Recalcule le prix si AutoUpdate = 'Y' et prix non définis. " & vbCrLf &
                                "CASE WHEN T1.""U_AutoUpdate"" ='Y' and coalesce(T1.""U_ListNum"",0) <>0 and coalesce(T1.""U_Price"",0)=0 and coalesce(T2.""Price"",0)<>0 then coalesce(T2.""Price"",0)*(1-(coalesce(T1.""U_Discount"",0.0)/100)) else coalesce(T1.""U_Price"",0) end,  " & vbCrLf &
                                "case when coalesce(T1.""U_Currency"",'')='' then OADM.""MainCurncy"" else T1.""U_Currency"" end ,   " & vbCrLf &
                                "-- On Recalcule la remise si AutoUpdate = 'Y' et prix définis. " & vbCrLf &
                                "CASE WHEN T1.""U_AutoUpdate"" ='Y' and coalesce(T1.""U_ListNum"",0) <>0 and coalesce(T1.""U_Price"",0)<>0 and coalesce(T2.""Price"",0)<>0 then (1-(coalesce(T1.""U_Price"",0.0)/coalesce(T2.""Price"",0.0)))*100 else coalesce(T1.""U_Discount"",0) end,  " & vbCrLf &
                                "T1.""U_ListNum"" , T1.""U_FromDate"" , T1.""U_ToDate"" , T1.""U_AutoUpdate"" ,  " & vbCrLf &
                                "Case when V.""U_SPP1_ID"" is null then 'N' else 'Y' end as Expand  " & vbCrLf &
                                "from ""@MG2S_DVT_OSPP"" T0  " & vbCrLf &
                                "INNER JOIN ""@MG2S_DVT_SPP1"" T1 on T0.""Code"" = T1.U_OSPP_ID   " & vbCrLf &
                                "Left Join OITM on OITM.""ItemCode"" = T0.""U_ItemCode""  or OITM.""U_SYMETIX_DVT_ItemCode"" = T0.""U_ItemCode""  " & vbCrLf &
                                "left Join (Select U_SPP1_ID from  ""@MG2S_DVT_SPP2"" group by U_SPP1_ID) V on V.U_SPP1_ID = T1.""Code""   " & vbCrLf &
                                "left Join ""MG2S_DVT_ListesPrix"" T2 on T2.""PriceList"" = coalesce(T1.""U_ListNum"",0) and T2.""ItemCode"" = T0.""U_ItemCode""   " & vbCrLf &
                                "cross join OADM  " & vbCrLf &
                                "where OITM.""ItemCode"" is null  ")
            End If

            If SBOTools.SQL_ObjectExist("MG2S_DVT_vwSPP2", SBOTools.Sql_Object_Type.View) Then
                If pForce Then
                    ADOcnSBO.Execute("DROP view ""MG2S_DVT_vwSPP2""")
                End If
            End If
            If Not SBOTools.SQL_ObjectExist("MG2S_DVT_vwSPP2", SBOTools.Sql_Object_Type.View) Then
                ' Quantity breaks from SPP2 and from reference breaks joined through period and
                ' header, with the period Code and break Code filling the SPP1LNum and SPP2LNum
                ' columns. AutoUpdate and the list number come from the period row, while price,
                ' discount and currency come from the break. Example: a break with price 0 and
                ' discount 20 under an auto-updating period whose list price is 50 shows
                ' 50*(1-20/100) = 40.
                ADOcnSBO.Execute("CREATE View ""MG2S_DVT_vwSPP2"" as  " & vbCrLf &
                                "Select 'SAP' as ""SOURCE"",""ItemCode"",""CardCode"",""SPP1LNum"",""SPP2LNum"",""Amount"",""Price"",""Currency"",""Discount"" from SPP2  " & vbCrLf &
                                IIf(InclBothCode, "Union ALL  " & vbCrLf &
                                                "Select 'SAP' as ""SOURCE"",T1.""U_SYMETIX_DVT_ItemCode"" ,T0.""CardCode"",T0.""SPP1LNum"",T0.""SPP2LNum"",T0.""Amount"",T0.""Price"",T0.""Currency"",T0.""Discount"" from SPP2   T0 INNER JOIN OITM T1 on T0.""ItemCode""= T1.""ItemCode"" where  COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>'' and COALESCE(T1.""U_SYMETIX_DVT_ItemCode"",'')<>T1.""ItemCode""    " & vbCrLf, "") &
                                "Union ALL  " & vbCrLf &
                                "Select 'REF' ,T0.""U_ItemCode"",T0.""U_CardCode"",T1.""Code"",T2.""Code"",T2.""U_Amount"", " & vbCrLf &
                                "-- On Recalcule le prix si AutoUpdate = 'Y' et prix non définis.  " & vbCrLf &
                                "CASE WHEN T1.""U_AutoUpdate"" ='Y' and coalesce(T1.""U_ListNum"",0) <>0 and coalesce(T2.""U_Price"",0)=0 and coalesce(T3.""Price"",0)<>0 then coalesce(T3.""Price"",0)*(1-(coalesce(T2.""U_Discount"",0.0)/100)) else coalesce(T2.""U_Price"",0) end, " & vbCrLf &
                                "case when coalesce(T2.""U_Currency"",'')='' then OADM.""MainCurncy"" else T2.""U_Currency"" end, " & vbCrLf &
                                "-- On Recalcule la remise si AutoUpdate = 'Y' et prix définis.  " & vbCrLf &
                                "CASE WHEN T1.""U_AutoUpdate"" ='Y' and coalesce(T1.""U_ListNum"",0) <>0 and coalesce(T2.""U_Price"",0)<>0 and coalesce(T3.""Price"",0)<>0 then (1-(coalesce(T2.""U_Price"",0.0)/coalesce(T3.""Price"",0.0)))*100 else coalesce(T2.""U_Discount"",0) end  " & vbCrLf &
                                "from ""@MG2S_DVT_OSPP"" T0  " & vbCrLf &
                                "INNER JOIN ""@MG2S_DVT_SPP1"" T1 on T0.""Code"" = T1.U_OSPP_ID  " & vbCrLf &
                                "INNER JOIN ""@MG2S_DVT_SPP2"" T2 on T2.U_SPP1_ID = T1.""Code""  " & vbCrLf &
                                "Left Join OITM on OITM.""ItemCode"" = T0.""U_ItemCode"" or OITM.""U_SYMETIX_DVT_ItemCode"" = T0.""U_ItemCode""  " & vbCrLf &
                                "left Join ""MG2S_DVT_ListesPrix"" T3 on T3.""PriceList"" = coalesce(T1.""U_ListNum"",0) and T3.""ItemCode"" = T0.""U_ItemCode""  " & vbCrLf &
                                "cross join OADM  " & vbCrLf &
                                "where OITM.""ItemCode"" is null ")
            End If

            ' Reached only when every statement above has succeeded.
            retVal = True
        Catch ex As Exception
            ' Any failing statement ends the run here. Statements that already ran are not undone,
            ' so a failure after a DROP can leave that object missing until a later call succeeds.
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.Source
            If stackTrace <> "" Then LastErrorSource = LastErrorSource & "/" & stackTrace
            LastStackTrace = ex.StackTrace
            retVal = False
        End Try
        ' Callers read the outcome from this flag and the LastError fields; the exception is not
        ' rethrown.
        Return retVal
    End Function

#End Region

End Class
