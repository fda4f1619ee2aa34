namespace JalreTia
{
    // The host enums, holding every name the parts use. Names of one meaning share one value:
    // one name of each value is the host's own (a DictionaryResource key where there is one)
    // and is given the number, the others are declared as aliases of it.
    //
    // ToString() and Enum.GetName() find a value by binary search over the members in value
    // order, so of several names of one value they return the one the search lands on, not
    // the first. The members are therefore declared in value order, and within each value the
    // host's name stands at the place the search reaches. Adding or moving a member changes
    // those places: check ToString() of every value afterwards.

    /// <summary>
    /// When a server runs its send or get job (StartTypeSendData, StartTypeGetData). The five
    /// values are the host's dictionary keys; every other name is the word one part uses for the
    /// same schedule.
    /// </summary>
    public enum StartTypes
    {
        AtStart = WithServerStart,                  // 004
        Manual = WithServerStart,                   // 008 031 034 048; MANUAL in 045 (024's Manual, "never", is DoNotStart there)
        OnlyOneTime = WithServerStart,              // 009
        Automatic = WithServerStart,                // 011 016
        OnRequest = WithServerStart,                // 012
        EventExport = WithServerStart,              // 014
        ManualSend = WithServerStart,               // 015
        Now = WithServerStart,                      // 017 024 028
        Immediately = WithServerStart,              // 018 021 029
        Operation = WithServerStart,                // 019
        sdtAppStart = WithServerStart,              // 019
        OnlyManually = WithServerStart,             // 020
        OneTime = WithServerStart,                  // 023
        WithServerStart = 0,
        stOnStart = WithServerStart,                // 025
        Start = WithServerStart,                    // 025
        OnStart = WithServerStart,                  // 027 037
        StartNow = WithServerStart,                 // 032
        OnlyStart = WithServerStart,                // 036
        StartTime = WithServerStart,                // 038
        None = WithServerStart,                     // 042
        SpecificDay = WithServerStart,              // 044
        OnceAllData = WithServerStart,              // 046
        TurningOff = WithServerStart,               // 047
        AtTime = EveryDayAtExactTime,               // 004 047
        Time_ToDay = EveryDayAtExactTime,           // 008
        EveryDay = EveryDayAtExactTime,             // 009
        OnSpecificTime = EveryDayAtExactTime,       // 011
        EveryDayAtExactTime = 1,
        PerTime = EveryDayAtExactTime,              // 012
        OncePerDay = EveryDayAtExactTime,           // 014
        OnlyAtTime = EveryDayAtExactTime,           // 015
        Daily = EveryDayAtExactTime,                // 016 018 048
        DayTime = EveryDayAtExactTime,              // 017 025
        Schedule = EveryDayAtExactTime,             // 019
        sdtTime = EveryDayAtExactTime,              // 019
        SendDataAtTime = EveryDayAtExactTime,       // 020
        TimerDaily = EveryDayAtExactTime,           // 021
        DailySpecifiedTime = EveryDayAtExactTime,   // 023
        OnTime = EveryDayAtExactTime,               // 024
        stEveryDay = EveryDayAtExactTime,           // 025
        EveryDayTime = EveryDayAtExactTime,         // 027
        Time = EveryDayAtExactTime,                 // 028 031 042
        OnlyTime = EveryDayAtExactTime,             // 029 038
        OneTimeInDay = EveryDayAtExactTime,         // 032
        ByTime = EveryDayAtExactTime,               // 037
        SpecificTime = EveryDayAtExactTime,         // 044
        DailyAllData = EveryDayAtExactTime,         // 046
        AtInterval = Cycle,                         // 004
        Periodical = Cycle,                         // 008
        Interval = Cycle,                           // 011 016 019 031 042 048; InterVal in 009
        PerInterval = Cycle,                        // 012
        VariablePeriod = Cycle,                     // 014
        PerMinutes = Cycle,                         // 015
        Timer = Cycle,                              // 017
        Periodically = Cycle,                       // 018
        SendDataEvery = Cycle,                      // 020
        Cycle = 2,
        TimerRepeating = Cycle,                     // 021
        IntervalFromPreviousEvent = Cycle,          // 023
        ByPerion = Cycle,                           // 024
        sdtInterval = Cycle,                        // 019
        stInterval = Cycle,                         // 025
        Periodic = Cycle,                           // 025
        OnInterval = Cycle,                         // 027
        EveryTime = Cycle,                          // 028
        Period = Cycle,                             // 029
        TimerInterval = Cycle,                      // 032
        MinInterval = Cycle,                        // 036
        OnStartTime = Cycle,                        // 037
        StartTimeInterval = Cycle,                  // 038
        TimeInterval = Cycle,                       // 044
        CONTINUALY = Cycle,                         // 045
        AllData = Cycle,                            // 046
        Restart = Cycle,                            // 047
        AtDateTime = ExactDateTime,                 // 004 047
        Time_ToDate = ExactDateTime,                // 008
        TimeTable = ExactDateTime,                  // 009
        OnSpecifiedDateAndTime = ExactDateTime,     // 011
        PerTimeInterval = ExactDateTime,            // 012
        OncePerPeriod = ExactDateTime,              // 014
        OnlyOnTheDate = ExactDateTime,              // 015
        Once = ExactDateTime,                       // 016 024
        DateTime = ExactDateTime,                   // 017
        TimeSet = ExactDateTime,                    // 018
        FixedTime = ExactDateTime,                  // 019
        ExactDateTime = 3,
        sdtDateTime = ExactDateTime,                // 019
        SendDataAtDateTime = ExactDateTime,         // 020
        TimerOnce = ExactDateTime,                  // 021
        SpecifiedTime = ExactDateTime,              // 023
        stOnce = ExactDateTime,                     // 025
        DayTimeOnce = ExactDateTime,                // 025
        EveryDayTimeAndDate = ExactDateTime,        // 027
        DateAndTime = ExactDateTime,                // 028 031 042
        OnlyDateTime = ExactDateTime,               // 029 038
        OneTimeOnly = ExactDateTime,                // 032
        AfterIntervals = ExactDateTime,             // 036
        ByDateTime = ExactDateTime,                 // 037
        SpecificDayAndTime = ExactDateTime,         // 044
        ONCE_A_DAY = ExactDateTime,                 // 045
        PeriodicallyAllData = ExactDateTime,        // 046
        Manual_Only = DoNotStart,                   // 016
        NotStart = DoNotStart,                      // 017
        Off = DoNotStart,                           // 018
        UtilityStart = DoNotStart,                  // 019
        sdtNever = DoNotStart,                      // 019
        NeverRun = DoNotStart,                      // 021
        DoNotStart = 4,
        Disabled = DoNotStart,                      // 023 048
        stManual = DoNotStart,                      // 025
        Manually = DoNotStart,                      // 025 027
        Select = DoNotStart,                        // 028
        OnlyGet = DoNotStart,                       // 029
        OnlySend = DoNotStart,                      // 029
        Disable = DoNotStart                        // 031
    }

    /// <summary>
    /// The state a server shows in the main window. The first eleven values are the host's
    /// dictionary keys; the other names are the words the parts use for those states.
    /// </summary>
    public enum ServerActiveState
    {
        Ready = Idle,                               // 016 023 037
        FTPReady = Idle,                            // 016
        Free = Idle,                                // 012 043
        AtIdle = Idle,                              // 025
        NoActiveProcess = Idle,                     // 031
        Waiting = Idle,                             // 015 041
        Sleeping = Idle,                            // 037 047
        WaitingForFileExchange = Idle,              // 047
        Listen = Idle,                              // 020
        Normal = Idle,                              // 019 029
        OK = Idle,                                  // 007 012 017 024
        sasNone = Idle,                             // 019
        None = Idle,                                // 007 014
        NA = Idle,                                  // 024
        Active = Idle,                              // 005 006 008 011 015 018 025 036 038
        Idle = 0,                                   // 002 021 038 046
        Live = Idle,                                // 036
        Started = Idle,                             // 027 039 042
        StartedSuccess = Idle,                      // 040
        Running = Idle,                             // 035
        Enabled = Idle,                             // 045
        IsOnline = Idle,                            // 009
        saOnline = Idle,                            // 025
        Activated = Idle,                           // 047
        SYNCHRONIZED = Idle,                        // 025
        Busy = Working,                             // 008 041 043
        IsBusy = Working,                           // 009
        Working = 1,                                // 010 023 037 039 045 046
        Sending = DataExchange,                     // 019 023
        SendingData = DataExchange,                 // 044
        Send = DataExchange,                        // 014
        sasSftpSending = DataExchange,              // 019
        DataExchange = 2,
        SendDataInit = DataExchange,                // 020
        GettingData = DataCollection,               // 023
        Importing = DataCollection,                 // 025
        DataCollection = 3,
        Processing = DataProcessing,                // 011 028 042
        InProcess = DataProcessing,                 // 024
        Progress = DataProcessing,                  // 024
        DataProcessing = 4,
        Optimizing = DataProcessing,                // 004
        Inserting = DataProcessing,                 // 025
        DeviceConnecting = 5,
        DeviceDisconnecting = 6,
        LoadDataToDevice = 7,
        UnloadDataFromDevice = 8,
        Error = ServerError,                        // 007 012 014 023 029 039
        ServerError = 9,
        saError = ServerError,                      // 025
        StoppedWithErrors = ServerError,            // 039
        NoContact = ServerError,                    // 044
        Terminated = Stopped,                       // 015 043
        Disabled = Stopped,                         // 006 036 044 045
        IsOffline = Stopped,                        // 009
        Finished = Stopped,                         // 011
        Stopped = 10,                               // 002 022 023 035 038 039 040 042 046
        StoppedSuccess = Stopped,                   // 040
        Deleted = Stopped,                          // 008
        ServerIsDescontinued = Stopped,             // 020
        ssInactive = Stopped,                       // 026
        Connected = 11,                             // 010 023 025
        Disconnected = 12,                          // 010
        Unknown = 13,                               // 005
        Warning = 14                                // 028
    }

    /// <summary>
    /// The ways a server reaches its device or data. The first six values are the host's dictionary
    /// keys; the rest are the channels the parts name, one value per meaning.
    /// </summary>
    public enum Interfaces
    {
        Ethernet = Network,                         // 028
        INET = Network,                             // 021
        Network = 0,
        RS232 = Serial,                             // 022 028 032 044
        RS232_Interface = Serial,                   // 031
        Serial = 1,
        ciRS232 = Serial,                           // 026
        COM = Serial,                               // 016; Com in 012
        Parallel = 2,
        LPT = Parallel,                             // 024
        USB = 3,                                    // 009 028
        FolderExchange = File,                      // 017
        File = 4,                                   // 002
        Directory = File,                           // 019
        FileExchange = File,                        // 025
        oneFile = File,                             // 039
        Shared_WH_Folder_Interface = File,          // 031
        CsvFile = File,                             // 027
        XMLFile = File,                             // 018
        Keyboard = 5,
        FTP = 6,                                    // 016 019 021 024 045
        HTTP = 7,                                   // 016
        HTTPServer = HTTP,                          // 017
        WebService = 8,                             // 020 027
        MailExchange = SMTP,                        // 017
        SMTP = 9,                                   // 045
        CloudMail = 10,                             // 045
        NextCloud = 11,                             // 045
        DRDAV = 12,                                 // 045
        SQL = Database,                             // 040
        SQL_Server = Database,                      // 008
        Database = 13,                              // 025 039; DataBase in 005 018
        SQLQuery = Database,                        // 015
        OLEDB = Database,                           // 014
        WareHouse_Pro = WarehousePro,               // 007
        WHPro = WarehousePro,                       // 037 048
        MI_WarehousePro = WarehousePro,             // 036
        WarehousePROExport = WarehousePro,          // 042
        WarehousePro = 14,                          // 006 041
        GIN_Interface = 15,                         // 038
        Action_interface = 16,                      // 010
        Faceless = 17,                              // 011
        SendData = 18,                              // 047
        Window = 19,                                // 035
        Export = 20,                                // 043
        IData = 21,                                 // 029
        loServer = 22,                              // 019
        ECODEDataExchange = 23,                     // 021
        Unknown = none,                             // 004
        none = 24,                                  // 019
        Other = 25                                  // 023
    }

    /// <summary>
    /// The file formats a server reads or writes (DeviceServer.FileTypes and FileType).
    /// </summary>
    public enum FileTypes
    {
        Xml = 0,                                    // 034 041; XML in 012 020 042, xml in 035
        Csv = 1,                                    // 034; CSV in 011 039 047, csv in 043
        DBF = Dbase,                                // 005 007 014
        Dbase = 2,                                  // 034
        DB = Database,                              // 015
        Database = 3,                               // 037
        XLS = 4,                                    // 044
        XLSX = 5,                                   // 004
        TXT_Files = 6,                              // 038
        Dat = 7,                                    // 040
        Accounting_file = 8,                        // 010
        Tempo = 9,                                  // 006
        NODATA = 10,                                // 009
        SDF = 11,                                   // 039
        SBS = 12,                                   // 036
        ALL = 13                                    // 008
    }

    /// <summary>
    /// Warehouse Pro operation types. A value is the number kept in operations.OperType (sale 2,
    /// order 19, ...); the names from 0 to 46 follow 034's switch over (MIOperation)OperType, 8 being
    /// the receiving row of a transfer. Values from 100 up are document kinds with no operation type
    /// of their own, and 9999 lets 011 take the type from each imported document.
    /// </summary>
    public enum MIOperation
    {
        MaterialsPurchase = 0,                      // 034
        MaterialsReceipt = Purchase,                // 034
        Purchase = 1,                               // 024 038
        Delivery = Purchase,                        // 011 014 021 025
        ReceiptFromSupplier = Purchase,             // 015 024
        otPurchase = Purchase,                      // 027
        Sale = 2,                                   // 011 015 021 024 025 027 029 034
        Sales = Sale,                               // 038
        SaleOperation = Sale,                       // 018
        otWBill = Sale,                             // 027
        moOperPurchase = Sale,                      // 021
        moSale = Sale,                              // 003
        Losses = Waste,                             // 034
        Waste = 3,                                  // 024
        RM_Refusal = Waste,                         // 011
        Inventory = StockTaking,                    // 034
        StockTaking = 4,                            // 024
        InventoryRecord = StockTaking,              // 018
        StoreInitialization = 5,                    // 034
        MaterialsReceipt_Processing = 6,            // 034
        Transfer = 7,                               // 015 024 034
        TransferIn = 8,                             // 024
        AssemblyMaterials = 9,                      // 034
        Production = 10,                            // 034 036
        Assembly = Production,                      // 024
        WriteOff = 11,                              // 015 024
        AssemblySale = WriteOff,                    // 034
        Request = 12,
        Received = Request,                         // 034
        PurchaseOrder = Request,                    // 012 021
        otOrder = Request,                          // 027
        Given = 13,                                 // 034
        Cash = 14,                                  // 034
        СreditCard = 15,                            // 034, spelt with a Cyrillic first letter
        BankTransfer = 16,                          // 034
        Voucher = 17,                               // 034
        Investment = 18,                            // 034
        SaleOrder = Order,                          // 012
        moPurchaseOrder = Order,                    // 021
        otPurchaseReq = Order,                      // 027
        ClientOrder = Order,                        // 029
        Order = 19,                                 // 015 021 025 034
        MaterialsProduction = 20,                   // 034
        ConsumtionExpenditure_Processing = MaterialsProduction, // 034
        GoodsProduction = 21,                       // 034
        ReceiptInitial = GoodsProduction,           // 034
        RecieptInitialMaterials = 22,               // 034
        ProductionInitial = GoodsReceipt,           // 034
        GoodsReceipt = 23,                          // 034
        RecieptFinalMaterials = 24,                 // 034
        ProductionFinal = 25,                       // 034
        LossesFinalMaterials = 26,                  // 034
        LossesFinalProduction = 27,                 // 034
        Monetary = 28,                              // 034
        Bonus = 29,                                 // 034
        DebtIn = 30,                                // 034
        DebtOut = 31,                               // 034
        SaleWithSecondDocument = 32,                // 034
        BillInitialization = 33,                    // 034
        Refund = 34,                                // 024
        Return = Refund,                            // 024 034
        ReverseFlow = 35,                           // 034
        Arrival = 36,                               // 034
        ReverseFlow2 = 37,                          // 034
        Negative_Inventory = 38,                    // 034
        Positive_Inventory = 39,                    // 034
        Discount = 40,                              // 034
        Markup = 41,                                // 034
        Accrual = 42,                               // 034
        Set_Rate = 43,                              // 034
        Return_From_Sales = 44,                     // 034
        Consumtion_In = 45,                         // 034
        Consumtion_Out = 46,                        // 034
        POS = 100,                                  // 024
        PointOfSale = POS,                          // 024
        CashRegister = 101,
        CDR = 102,
        Invoice = IssuedInvoices,                   // 021
        moOperSalesInvoice = IssuedInvoices,        // 021
        otInvoice = IssuedInvoices,                 // 027
        ProformaInvoice = IssuedInvoices,           // 027
        Orders = IssuedInvoices,                    // 017
        SPReceiptOfAcceptanceCertificate = IssuedInvoices, // 024
        OrderOut = IssuedInvoices,                  // 024
        IssuedInvoices = 103,
        SPReceiptOfGoodsAndServices = ReceivedInvoices, // 024
        OrderIn = ReceivedInvoices,                 // 024
        ReceivedInvoices = 104,
        CreditInvoice = RefundToSupplier,           // 024
        RefundToSupplier = 105,
        TransferOut = RefundToSupplier,             // 024
        MoneyIn = 106,                              // 024
        IncomingCash = MoneyIn,                     // 024
        CashTransfer = MoneyOut,                    // 024
        MoneyOut = 107,                             // 024
        CurrencyTransfer = BankIn,                  // 024
        BankIn = 108,                               // 024
        IncomingPayment = BankIn,                   // 024
        BankOut = 109,                              // 024
        OutgoungCash = BankOut,                     // 024
        OutgoingPayment = BankOut,                  // 024
        Dissasembly = 110,                          // 024
        ShipmentToCustomer = 111,                   // 024
        WaybillSale = 112,                          // 024
        WaybillReturn = 113,                        // 024
        Complaint = 114,                            // 024
        IncreasePriceIncome = 115,                  // 024
        PriceList = 116,                            // 014
        Barter = 117,                               // 011
        Recipes = 118,                              // 036
        DeliveryAdvice = 119,                       // 025
        Auto = 9999,
        Get = Auto                                  // 011
    }

    /// <summary>
    /// The Warehouse Pro tables 034 exchanges. ToString() of a value names an ExImStruct field.
    /// </summary>
    public enum MITables
    {
        Goods = 0,                                  // 034
        Partners = 1,                               // 034
        Objects = 2,                                // 034
        Operations = 3,                             // 034
        OperationsItems = 4,                        // 034
        VATGroups = 5,                              // 034
        Users = 6,                                  // 034
        Currencies = 7,                             // 034
        Documents = 8,                              // 034
        Payments = 9,                               // 034
        Productions = 10                            // 034
    }

    /// <summary>
    /// The goods column that holds the code a server matches goods by. ToString() of a value is
    /// put into SQL as the column name.
    /// </summary>
    public enum GoodIDFields
    {
        Code = 0,
        BarCode1 = 1,
        BarCode2 = 2,
        BarCode3 = 3,
        Catalog1 = 4,
        Catalog2 = 5,
        Catalog3 = 6,
        Name = 7,
        Name2 = 8,
        Description = 9
    }

    /// <summary>
    /// The partners column that holds the code a server matches partners by. ToString() of a value
    /// is put into SQL as the column name.
    /// </summary>
    public enum PartnerIDFields
    {
        Code = 0,
        Company = 1,
        Company2 = 2,
        Bulstat = 3,
        TaxNo = 4,
        CardNumber = 5,
        Note1 = 6,
        Note2 = 7
    }

    /// <summary>
    /// The goods column that holds a good's coefficient. ToString() of a value is put into SQL as
    /// the column name.
    /// </summary>
    public enum KIDFields
    {
        Ratio = 0,
        Catalog1 = 1,
        Catalog2 = 2,
        Catalog3 = 3
    }

    /// <summary>
    /// The goods column that holds the measure unit.
    /// </summary>
    public enum GoodsUnits
    {
        Measure1 = 0,
        Measure2 = 1
    }

    /// <summary>
    /// The goods price column a server uses. ToString() of a value is put into SQL as the column name.
    /// </summary>
    public enum MIPrices
    {
        PriceOut1 = 0,
        PriceOut2 = 1,
        PriceOut3 = 2,
        PriceOut4 = 3,
        PriceOut5 = 4,
        PriceOut6 = 5,
        PriceOut7 = 6,
        PriceOut8 = 7,
        PriceOut9 = 8,
        PriceOut10 = 9
    }

    /// <summary>
    /// The access a server's settings allow. Defaul is the name DeviceServer's [DefaultValue] gives.
    /// </summary>
    public enum Permissions
    {
        Default = 0,
        Defaul = Default                            // 002
    }

    /// <summary>
    /// Which goods a server takes by goods.IsVeryUsed: 0, -1 or both (029 reads the number).
    /// </summary>
    public enum Usability
    {
        uNormal = ProductIsAvailable,               // 025
        ProductIsAvailable = 0,
        InUse = ProductIsAvailable,                 // 025
        uVeryUsed = ProductIsVeryUsed,              // 025
        ProductIsVeryUsed = 1,
        NotinUse = ProductIsVeryUsed,               // 025
        AllProducts = 2,
        uAll = AllProducts,                         // 025
        All = AllProducts                           // 025
    }

    /// <summary>
    /// The characters a reader passes on.
    /// </summary>
    public enum SymbolFilterTypes
    {
        None = 0,
        Numeric = 1,
        AlphaNumeric = 2,
        Alpha = 3,
        PrintableCharacters = 4
    }

    /// <summary>
    /// Serial speeds. Each value is the rate itself, and ToString() of a value is "bps" and the rate:
    /// ServerManager reads the rate from ToString().Substring(3).
    /// </summary>
    public enum BaudRates
    {
        bps1200 = 1200,
        bps2400 = 2400,
        bps4800 = 4800,
        bps9600 = 9600,                             // 002
        _9600 = bps9600,                            // 022
        bps14400 = 14400,
        bps19200 = 19200,
        bps38400 = 38400,
        bps57600 = 57600,
        br57600 = bps57600,                         // 026
        bps115200 = 115200
    }

    /// <summary>
    /// The result of WarehousePro.Init(). Success is 0, which 029 compares with.
    /// </summary>
    public enum WhProInitResult
    {
        OK = Normal,                                // 038
        wiOK = Normal,                              // 025
        Success = Normal,                           // 025
        Normal = 0,                                 // 002 033
        _Init = Normal,                             // 025
        Successful = Normal,                        // 027
        LoginFailed = 1,                            // 002 033
        Error = 2                                   // 002
    }

    /// <summary>
    /// The result of WarehousePro.DatabaseValidation().
    /// </summary>
    public enum ValidateDB
    {
        Correct = 0,                                // 002
        DifferentProduct = 1,                       // 002
        DifferentVersion = 2,                       // 002
        Unknown = 3                                 // 002
    }

    /// <summary>
    /// The operations WarehousePro.CheckUserRights() knows, numbered as in operations.OperType.
    /// </summary>
    public enum OperationTypes
    {
        Delivery = 1,                               // 002
        Sale = 2,                                   // 002
        Transfer = 7                                // 002
    }

    /// <summary>
    /// The processor model of m_Processor.
    /// </summary>
    public enum ProcessorModel
    {
        UNKNOWN = 0                                 // 002
    }

    /// <summary>
    /// The processor maker of m_Processor.
    /// </summary>
    public enum Manufacturer
    {
        AMD = 0                                     // 002
    }

    /// <summary>
    /// The kind of a receipt kept in ecrreceipts.ReceiptType (022 writes these for closes that book
    /// no document; the other register parts write the numbers 1 sale, 3 refund, 6 journal import).
    /// </summary>
    public enum MIReceiptType
    {
        VoidFiscal = 2,                             // 022
        RefundFiscal = 3                            // 022
    }
}
