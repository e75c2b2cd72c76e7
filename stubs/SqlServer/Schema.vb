' Stand-in (test double) for the company's SQL Server: the SAP Business One tables and columns the
' library reads and writes (../shared/notes/G1-G6.md, section 4), with SAP's names, types and keys.
Namespace SqlServerStandIn

    Friend Module Schema

        ''' <summary>Sales and purchasing documents: header table and line table.</summary>
        Private ReadOnly Documents As String(,) = {
            {"OQUT", "QUT1"}, {"ORDR", "RDR1"}, {"ODLN", "DLN1"}, {"OINV", "INV1"}, {"ORDN", "RDN1"}, {"ORIN", "RIN1"},
            {"OPQT", "PQT1"}, {"OPOR", "POR1"}, {"OPDN", "PDN1"}, {"ORPD", "RPD1"}, {"OPCH", "PCH1"}, {"ORPC", "RPC1"},
            {"OIGN", "IGN1"}, {"OIGE", "IGE1"}, {"ODRF", "DRF1"}}

        ''' <summary>
        ''' The header and line column lists hold far fewer columns than SAP Business One's document
        ''' tables, so a query naming any other column fails against these tables, though it would
        ''' run against a company database.
        ''' </summary>
        Private Const DocumentHeader As String = "DocEntry int NOT NULL, DocNum int, ObjType nvarchar(20), DocDate datetime, DocDueDate datetime, " &
            "CardCode nvarchar(15), DocCur nvarchar(3), DocTotal numeric(19,6), PaidToDate numeric(19,6) DEFAULT 0, DocType char(1), DocStatus char(1), " &
            "TaxDate datetime, CardName nvarchar(100), NumAtCard nvarchar(100), Comments nvarchar(254), JrnlMemo nvarchar(50), LicTradNum nvarchar(32), " &
            "SlpCode int, VatPercent numeric(19,6), DiscPrcnt numeric(19,6), PRIMARY KEY (DocEntry)"

        Private Const DocumentLine As String = "DocEntry int NOT NULL, LineNum int NOT NULL, VisOrder int, ItemCode nvarchar(50), Dscription nvarchar(200), " &
            "Quantity numeric(19,6), Price numeric(19,6), DiscPrcnt numeric(19,6), OpenQty numeric(19,6), LineStatus char(1), PriceBefDi numeric(19,6), " &
            "LineTotal numeric(19,6), WhsCode nvarchar(8), FreeTxt nvarchar(100), SerialNum nvarchar(17), SlpCode int, BaseType int, BaseEntry int, BaseLine int, " &
            "PRIMARY KEY (DocEntry, LineNum)"

        ''' <summary>
        ''' Each table here likewise has only a subset of SAP's columns, and some SAP defaults and
        ''' keys are not reproduced, so code that reads or writes fields missing here cannot be
        ''' exercised with this schema.
        ''' </summary>
        Private ReadOnly Tables As String() = {
            "OITM (ItemCode nvarchar(50) NOT NULL, ItemName nvarchar(200), FrgnName nvarchar(200), ItmsGrpCod int, CodeBars nvarchar(254), " &
                "OnHand numeric(19,6), TreeType char(1), InvntItem char(1), FirmCode int, LastPurPrc numeric(19,6), LastPurCur nvarchar(3), " &
                "LstEvlPric numeric(19,6), SalFactor1 numeric(19,6), SalFactor2 numeric(19,6), DocEntry int, FrozenFor char(1), " &
                "FrozenFrom datetime, FrozenTo datetime, ValidFor char(1), ValidFrom datetime, ValidTo datetime, " & QueryGroups() & ", " &
                "SWW nvarchar(16), IncomeAcct nvarchar(15), ExpensAcct nvarchar(15), GLMethod char(1) DEFAULT 'W', SellItem char(1) DEFAULT 'Y', " &
                "PrchseItem char(1) DEFAULT 'Y', AssetItem char(1) DEFAULT 'N', VATLiable char(1) DEFAULT 'Y', ManSerNum char(1) DEFAULT 'N', " &
                "MngMethod char(1) DEFAULT 'A', FrozenComm nvarchar(30), MinLevel numeric(19,6), ReorderQty numeric(19,6), PRIMARY KEY (ItemCode))",
            "ITM1 (ItemCode nvarchar(50) NOT NULL, PriceList int NOT NULL, Price numeric(19,6), Currency nvarchar(3), PRIMARY KEY (ItemCode, PriceList))",
            "OITW (ItemCode nvarchar(50) NOT NULL, WhsCode nvarchar(8) NOT NULL, RevenuesAc nvarchar(15), ExpensesAc nvarchar(15), ARCMAct nvarchar(15), " &
                "APCMAct nvarchar(15), PRIMARY KEY (ItemCode, WhsCode))",
            "OITB (ItmsGrpCod int NOT NULL, ItmsGrpNam nvarchar(20), PRIMARY KEY (ItmsGrpCod))",
            "OITG (ItmsTypCod int NOT NULL, ItmsGrpNam nvarchar(20), PRIMARY KEY (ItmsTypCod))",
            "OMRC (FirmCode int NOT NULL, FirmName nvarchar(30), PRIMARY KEY (FirmCode))",
            "OWHS (WhsCode nvarchar(8) NOT NULL, WhsName nvarchar(100), PRIMARY KEY (WhsCode))",
            "OIVL (TransSeq int NOT NULL, ItemCode nvarchar(50), DocDate datetime, InQty numeric(19,6), OutQty numeric(19,6), PRIMARY KEY (TransSeq))",
            "OINM (TransNum int NOT NULL, ItemCode nvarchar(50), DocDate datetime, InQty numeric(19,6), OutQty numeric(19,6), Warehouse nvarchar(8), " &
                "CreatedBy int, DocLineNum int, TransType int, PRIMARY KEY (TransNum))",
            "OBTN (AbsEntry int NOT NULL, ItemCode nvarchar(50), SysNumber int, DistNumber nvarchar(36), PRIMARY KEY (AbsEntry))",
            "OITL (LogEntry int NOT NULL, ItemCode nvarchar(50), DocEntry int, DocLine int, DocType int, DocDate datetime, PRIMARY KEY (LogEntry))",
            "ITL1 (LogEntry int NOT NULL, ItemCode nvarchar(50) NOT NULL, SysNumber int NOT NULL, Quantity numeric(19,6), PRIMARY KEY (LogEntry, ItemCode, SysNumber))",
            "OITT (Code nvarchar(50) NOT NULL, PriceList int, PRIMARY KEY (Code))",
            "ITT1 (Father nvarchar(50) NOT NULL, ChildNum int NOT NULL, Code nvarchar(50), Quantity numeric(19,6), PRIMARY KEY (Father, ChildNum))",
            "OSCN (ItemCode nvarchar(50) NOT NULL, CardCode nvarchar(15) NOT NULL, Substitute nvarchar(50) NOT NULL, PRIMARY KEY (ItemCode, CardCode, Substitute))",
            "OSPP (ItemCode nvarchar(50) NOT NULL, CardCode nvarchar(15) NOT NULL, Price numeric(19,6), Currency nvarchar(3), PRIMARY KEY (ItemCode, CardCode))",
            "SPP1 (ItemCode nvarchar(50) NOT NULL, CardCode nvarchar(15) NOT NULL, LINENUM int NOT NULL, Price numeric(19,6), Currency nvarchar(3), " &
                "FromDate datetime, ToDate datetime, PRIMARY KEY (ItemCode, CardCode, LINENUM))",
            "OPLN (ListNum int NOT NULL, ListName nvarchar(32), GroupCode int, PRIMARY KEY (ListNum))",
            "OCRD (CardCode nvarchar(15) NOT NULL, CardName nvarchar(100), CardFName nvarchar(100), E_Mail nvarchar(100), Currency nvarchar(3), " &
                "FatherCard nvarchar(15), DscntObjct int, DscntRel char(1), " & QueryGroups() & ", CardType char(1) DEFAULT 'C', GroupCode int, ListNum int, " &
                "VatStatus char(1) DEFAULT 'Y', validFor char(1) DEFAULT 'Y', frozenFor char(1) DEFAULT 'N', frozenFrom datetime, frozenTo datetime, " &
                "FrozenComm nvarchar(30), PRIMARY KEY (CardCode))",
            "CRD1 (CardCode nvarchar(15) NOT NULL, Address nvarchar(50) NOT NULL, AdresType char(1) NOT NULL, Street nvarchar(100), City nvarchar(100), " &
                "PRIMARY KEY (CardCode, Address, AdresType))",
            "OCLG (ClgCode int NOT NULL, CardCode nvarchar(15), Notes ntext, CntctDate datetime, Closed char(1), Action char(1), CntctType int, PRIMARY KEY (ClgCode))",
            "OCRG (GroupCode int NOT NULL, GroupName nvarchar(20), PRIMARY KEY (GroupCode))",
            "OCQG (GroupCode int NOT NULL, GroupName nvarchar(20), PRIMARY KEY (GroupCode))",
            "OCPR (CntctCode int NOT NULL, CardCode nvarchar(15), Cellolar nvarchar(50), Name nvarchar(50), Tel1 nvarchar(20), PRIMARY KEY (CntctCode))",
            "OSPG (CardCode nvarchar(15) NOT NULL, ObjType int NOT NULL, ObjKey int NOT NULL, Discount numeric(19,6), PRIMARY KEY (CardCode, ObjType, ObjKey))",
            "OJDT (TransId int NOT NULL, Number int, Ref1 nvarchar(100), RefDate datetime, TransCode nvarchar(4), PRIMARY KEY (TransId))",
            "JDT1 (TransId int NOT NULL, Line_ID int NOT NULL, Account nvarchar(15), ShortName nvarchar(15), RefDate datetime, TransCode nvarchar(4), " &
                "Credit numeric(19,6), Debit numeric(19,6), PRIMARY KEY (TransId, Line_ID))",
            "OACT (AcctCode nvarchar(15) NOT NULL, AcctName nvarchar(200), ActCurr nvarchar(3), FatherNum nvarchar(15), Postable char(1), " &
                "ExmIncome char(1), ActType char(1), FrozenFor char(1), FrozenFrom datetime, FrozenTo datetime, ValidFor char(1), " &
                "ValidFrom datetime, ValidTo datetime, FrozenComm nvarchar(30), PRIMARY KEY (AcctCode))",
            "ODSC (AbsEntry int NOT NULL, BankCode nvarchar(30), PRIMARY KEY (AbsEntry))",
            "OCRC (CreditCard int NOT NULL, CardName nvarchar(30), PRIMARY KEY (CreditCard))",
            "OCRP (CreditCard int NOT NULL, CrTypeCode int NOT NULL, CrTypeName nvarchar(30), PRIMARY KEY (CreditCard, CrTypeCode))",
            "OHED (edType int NOT NULL, name nvarchar(50), PRIMARY KEY (edType))",
            "ONNM (ObjectCode nvarchar(20) NOT NULL, DocSubType nvarchar(2) NOT NULL DEFAULT '--', AutoKey int, DfltSeries int, PRIMARY KEY (ObjectCode, DocSubType))",
            "NNM1 (ObjectCode nvarchar(20) NOT NULL, Series int NOT NULL, NextNumber int, PRIMARY KEY (ObjectCode, Series))",
            "OWTR (DocEntry int NOT NULL, DocNum int, DocDate datetime, CardCode nvarchar(15), Filler nvarchar(8), Comments nvarchar(254), PRIMARY KEY (DocEntry))",
            "WTR1 (DocEntry int NOT NULL, LineNum int NOT NULL, ItemCode nvarchar(50), Quantity numeric(19,6), Price numeric(19,6), WhsCode nvarchar(8), " &
                "FromWhsCod nvarchar(8), PRIMARY KEY (DocEntry, LineNum))",
            "OBNK (AcctCode nvarchar(15) NOT NULL, Sequence int NOT NULL, Ref nvarchar(35), DueDate datetime, Memo nvarchar(254), DebAmount numeric(19,6), " &
                "CredAmnt numeric(19,6), PRIMARY KEY (AcctCode, Sequence))",
            "ORTT (RateDate datetime NOT NULL, Currency nvarchar(3) NOT NULL, Rate numeric(19,6), PRIMARY KEY (RateDate, Currency))",
            "OADM (DateFormat char(1), MainCurncy nvarchar(3), DateSep char(1) DEFAULT '/')",
            "RDOC (DocCode nvarchar(8) NOT NULL, DocName nvarchar(120), Template image, PRIMARY KEY (DocCode))",
            "OALR (Code int NOT NULL, Type char(1), Priority char(1), Subject nvarchar(254), UserText ntext, UserSign int, PRIMARY KEY (Code))",
            "OAIB (AlertCode int NOT NULL, UserSign int NOT NULL, Opened char(1), RecDate datetime, WasRead char(1), PRIMARY KEY (AlertCode, UserSign))",
            "OADP (AttachPath nvarchar(254))",
            "OUSR (USERID int NOT NULL, USER_CODE nvarchar(25) NOT NULL UNIQUE, U_NAME nvarchar(155), SUPERUSER char(1), E_Mail nvarchar(100), PortNum nvarchar(50), PRIMARY KEY (USERID))",
            "OUPT (AbsId nvarchar(20) NOT NULL, Name nvarchar(64), Options int, FathId nvarchar(20), IsItem char(1), PRIMARY KEY (AbsId))",
            "UPT1 (PermId nvarchar(20) NOT NULL, FormId nvarchar(20) NOT NULL, VisOrder int, PRIMARY KEY (PermId, FormId))",
            "USR3 (UserLink int NOT NULL, PermId nvarchar(20) NOT NULL, Permission char(1), PRIMARY KEY (UserLink, PermId))",
            "OUTB (TableName nvarchar(19) NOT NULL, Descr nvarchar(30), ObjectType nvarchar(20), PRIMARY KEY (TableName))",
            "CUFD (TableID nvarchar(20) NOT NULL, FieldID int NOT NULL, AliasID nvarchar(50), Descr nvarchar(80), TypeID char(1), EditType char(1), " &
                "EditSize int, Dflt nvarchar(254), [NotNull] char(1), RTable nvarchar(21), PRIMARY KEY (TableID, FieldID))",
            "UFD1 (TableID nvarchar(20) NOT NULL, FieldID int NOT NULL, IndexID int NOT NULL, FldValue nvarchar(254), Descr nvarchar(254), " &
                "PRIMARY KEY (TableID, FieldID, IndexID))",
            "OUDO (Code nvarchar(20) NOT NULL, Name nvarchar(100), TableName nvarchar(19), LogTable nvarchar(20), TYPE char(1), MngSeries char(1), " &
                "CanDelete char(1), CanClose char(1), CanCancel char(1), ExtName nvarchar(254), CanFind char(1), CanYrTrnsf char(1), " &
                "CanDefForm char(1), CanLog char(1), OvrWrtDll char(1), CanNewForm char(1), PRIMARY KEY (Code))",
            "UDO1 (Code nvarchar(20) NOT NULL, SonNum int NOT NULL, TableName nvarchar(19), LogName nvarchar(20), PRIMARY KEY (Code, SonNum))",
            "UDO2 (Code nvarchar(20) NOT NULL, ColumnNum int NOT NULL, ColAlias nvarchar(52), ColumnDesc nvarchar(80), PRIMARY KEY (Code, ColumnNum))",
            "UDO3 (Code nvarchar(20) NOT NULL, ColumnNum int NOT NULL, ColAlias nvarchar(52), ColDesc nvarchar(80), PRIMARY KEY (Code, ColumnNum))"}

        ''' <summary>The 64 item or business partner properties QryGroup1 … QryGroup64.</summary>
        Private Function QueryGroups() As String
            Return String.Join(", ", Enumerable.Range(1, 64).Select(Function(n) "QryGroup" & n & " char(1)"))
        End Function

        ''' <summary>Creates the tables that do not exist yet and the row of the settings' user in OUSR.</summary>
        Friend Sub Create(engine As Engine)
            For Each definition In Tables
                ' T-SQL has no IF NOT EXISTS clause on CREATE TABLE, so SQL Server itself would
                ' reject this statement and the one for each document table below.
                engine.Execute("CREATE TABLE IF NOT EXISTS " & definition)
            Next
            For row = 0 To Documents.GetLength(0) - 1
                engine.Execute(String.Format("CREATE TABLE IF NOT EXISTS {0} ({1})", Documents(row, 0), DocumentHeader))
                engine.Execute(String.Format("CREATE TABLE IF NOT EXISTS {0} ({1})", Documents(row, 1), DocumentLine))
            Next
            Dim user = Settings.UserName.Replace("'", "''")
            engine.Execute(String.Format("INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) " &
                "SELECT IsNull((SELECT Max(USERID) FROM OUSR), 0) + 1, N'{0}', N'{0}', 'Y' " &
                "WHERE NOT EXISTS (SELECT 1 FROM OUSR WHERE USER_CODE = N'{0}')", user))
        End Sub

    End Module

End Namespace
