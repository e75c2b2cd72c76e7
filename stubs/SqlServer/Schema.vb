' Stand-in (test double) for the company's SQL Server: the SAP Business One tables and columns the
' library reads and writes (../shared/notes/G1-G6.md, section 4), with SAP's names, types and keys.
Namespace SqlServerStandIn

    Friend Module Schema

        ''' <summary>Sales and purchasing documents: header table and line table.</summary>
        Private ReadOnly Documents As String(,) = {
            {"OQUT", "QUT1"}, {"ORDR", "RDR1"}, {"ODLN", "DLN1"}, {"OINV", "INV1"}, {"ORDN", "RDN1"}, {"ORIN", "RIN1"},
            {"OPQT", "PQT1"}, {"OPOR", "POR1"}, {"OPDN", "PDN1"}, {"ORPD", "RPD1"}, {"OPCH", "PCH1"}, {"ORPC", "RPC1"}}

        Private Const DocumentHeader As String = "DocEntry int NOT NULL, DocNum int, ObjType nvarchar(20), DocDate datetime, DocDueDate datetime, " &
            "CardCode nvarchar(15), DocCur nvarchar(3), DocTotal numeric(19,6), PaidToDate numeric(19,6), PRIMARY KEY (DocEntry)"

        Private Const DocumentLine As String = "DocEntry int NOT NULL, LineNum int NOT NULL, VisOrder int, ItemCode nvarchar(50), Dscription nvarchar(200), " &
            "Quantity numeric(19,6), Price numeric(19,6), DiscPrcnt numeric(19,6), OpenQty numeric(19,6), LineStatus char(1), PRIMARY KEY (DocEntry, LineNum)"

        Private ReadOnly Tables As String() = {
            "OITM (ItemCode nvarchar(50) NOT NULL, ItemName nvarchar(200), FrgnName nvarchar(200), ItmsGrpCod int, CodeBars nvarchar(254), " &
                "OnHand numeric(19,6), TreeType char(1), InvntItem char(1), FirmCode int, LastPurPrc numeric(19,6), LastPurCur nvarchar(3), " &
                "LstEvlPric numeric(19,6), SalFactor1 numeric(19,6), SalFactor2 numeric(19,6), DocEntry int, FrozenFor char(1), " &
                "FrozenFrom datetime, FrozenTo datetime, ValidFor char(1), ValidFrom datetime, ValidTo datetime, " & QueryGroups() & ", PRIMARY KEY (ItemCode))",
            "ITM1 (ItemCode nvarchar(50) NOT NULL, PriceList int NOT NULL, Price numeric(19,6), Currency nvarchar(3), PRIMARY KEY (ItemCode, PriceList))",
            "OITW (ItemCode nvarchar(50) NOT NULL, WhsCode nvarchar(8) NOT NULL, RevenuesAc nvarchar(15), PRIMARY KEY (ItemCode, WhsCode))",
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
            "OSPP (ItemCode nvarchar(50) NOT NULL, CardCode nvarchar(15) NOT NULL, PRIMARY KEY (ItemCode, CardCode))",
            "OPLN (ListNum int NOT NULL, ListName nvarchar(32), GroupCode int, PRIMARY KEY (ListNum))",
            "OCRD (CardCode nvarchar(15) NOT NULL, CardName nvarchar(100), CardFName nvarchar(100), E_Mail nvarchar(100), Currency nvarchar(3), " &
                "FatherCard nvarchar(15), DscntObjct int, DscntRel char(1), " & QueryGroups() & ", PRIMARY KEY (CardCode))",
            "OCRG (GroupCode int NOT NULL, GroupName nvarchar(20), PRIMARY KEY (GroupCode))",
            "OCQG (GroupCode int NOT NULL, GroupName nvarchar(20), PRIMARY KEY (GroupCode))",
            "OCPR (CntctCode int NOT NULL, CardCode nvarchar(15), Cellolar nvarchar(50), PRIMARY KEY (CntctCode))",
            "OSPG (CardCode nvarchar(15) NOT NULL, ObjType int NOT NULL, ObjKey int NOT NULL, Discount numeric(19,6), PRIMARY KEY (CardCode, ObjType, ObjKey))",
            "OJDT (TransId int NOT NULL, Number int, Ref1 nvarchar(100), RefDate datetime, TransCode nvarchar(4), PRIMARY KEY (TransId))",
            "JDT1 (TransId int NOT NULL, Line_ID int NOT NULL, Account nvarchar(15), ShortName nvarchar(15), RefDate datetime, TransCode nvarchar(4), " &
                "Credit numeric(19,6), Debit numeric(19,6), PRIMARY KEY (TransId, Line_ID))",
            "OACT (AcctCode nvarchar(15) NOT NULL, FrozenFor char(1), FrozenFrom datetime, FrozenTo datetime, ValidFor char(1), " &
                "ValidFrom datetime, ValidTo datetime, PRIMARY KEY (AcctCode))",
            "ODSC (AbsEntry int NOT NULL, BankCode nvarchar(30), PRIMARY KEY (AbsEntry))",
            "OCRC (CreditCard int NOT NULL, CardName nvarchar(30), PRIMARY KEY (CreditCard))",
            "OCRP (CreditCard int NOT NULL, CrTypeCode int NOT NULL, CrTypeName nvarchar(30), PRIMARY KEY (CreditCard, CrTypeCode))",
            "OHED (edType int NOT NULL, name nvarchar(50), PRIMARY KEY (edType))",
            "ONNM (ObjectCode nvarchar(20) NOT NULL, DocSubType nvarchar(2) NOT NULL DEFAULT '--', AutoKey int, PRIMARY KEY (ObjectCode, DocSubType))",
            "OADP (AttachPath nvarchar(254))",
            "OUSR (USERID int NOT NULL, USER_CODE nvarchar(25) NOT NULL UNIQUE, U_NAME nvarchar(155), SUPERUSER char(1), PRIMARY KEY (USERID))",
            "OUPT (AbsId nvarchar(20) NOT NULL, PRIMARY KEY (AbsId))",
            "USR3 (UserLink int NOT NULL, PermId nvarchar(20) NOT NULL, Permission char(1), PRIMARY KEY (UserLink, PermId))",
            "OUTB (TableName nvarchar(19) NOT NULL, Descr nvarchar(30), PRIMARY KEY (TableName))",
            "CUFD (TableID nvarchar(20) NOT NULL, FieldID int NOT NULL, AliasID nvarchar(50), Descr nvarchar(80), PRIMARY KEY (TableID, FieldID))",
            "UFD1 (TableID nvarchar(20) NOT NULL, FieldID int NOT NULL, IndexID int NOT NULL, FldValue nvarchar(254), Descr nvarchar(254), " &
                "PRIMARY KEY (TableID, FieldID, IndexID))",
            "OUDO (Code nvarchar(20) NOT NULL, Name nvarchar(100), TableName nvarchar(19), PRIMARY KEY (Code))",
            "UDO1 (Code nvarchar(20) NOT NULL, SonNum int NOT NULL, TableName nvarchar(19), PRIMARY KEY (Code, SonNum))"}

        ''' <summary>The 64 item or business partner properties QryGroup1 … QryGroup64.</summary>
        Private Function QueryGroups() As String
            Return String.Join(", ", Enumerable.Range(1, 64).Select(Function(n) "QryGroup" & n & " char(1)"))
        End Function

        ''' <summary>Creates the tables that do not exist yet and the row of the settings' user in OUSR.</summary>
        Friend Sub Create(engine As Engine)
            For Each definition In Tables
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
