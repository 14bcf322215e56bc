-- Tables that this library reads and writes, for MariaDB started with
-- --lower-case-table-names=1 and --sql-mode="".

-- Settings
CREATE TABLE Property (PropertyID int NOT NULL DEFAULT 1, AutoCloseTransactionAfterPaid int DEFAULT 1, HeadOrBranch int DEFAULT 0, BrandID int DEFAULT 0, PRIMARY KEY (PropertyID));
CREATE TABLE ProductLevel (ProductLevelID int NOT NULL, StockInventoryCode varchar(50) DEFAULT '', HasCheckerSystem int DEFAULT 0, IsStockAtRealTime int DEFAULT 0,
  HasSplitTransactionFeature int DEFAULT 0, OpenHour datetime NULL, CloseHour datetime NULL, PRIMARY KEY (ProductLevelID));
CREATE TABLE ComputerAccess (ComputerID int NOT NULL, ProductLevelID int DEFAULT 0, StockToInvID int DEFAULT 0, PRIMARY KEY (ComputerID));
CREATE TABLE ProgramPropertyValue (ProgramTypeID int NOT NULL, PropertyID int NOT NULL, ShopID int NOT NULL DEFAULT 0, ComputerID int NOT NULL DEFAULT 0,
  PropertyValue varchar(255) DEFAULT '', PRIMARY KEY (ProgramTypeID, PropertyID, ShopID, ComputerID));
CREATE TABLE ErrorLog (ErrorLogID int NOT NULL AUTO_INCREMENT, ErrorDetail text, ErrorDateTime datetime NULL, PRIMARY KEY (ErrorLogID));
CREATE TABLE MaxTransactionNo (ComputerID int NOT NULL, MaxTransactionID int DEFAULT 0, PRIMARY KEY (ComputerID));
CREATE TABLE MaxDocumentID (ShopID int NOT NULL, MaxDocumentID int DEFAULT 0, PRIMARY KEY (ShopID));

-- Bills: each Front table and its permanent table have the same columns
CREATE TABLE OrderTransactionFront (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int DEFAULT 0, StockInvID int DEFAULT 0, CloseComputerID int DEFAULT 0,
  ReceiptID int DEFAULT 0, DocType int DEFAULT 0, SaleMode int DEFAULT 1, TransactionStatusID int DEFAULT 0, IsSplitTransaction int DEFAULT 0, OpenTime datetime NULL,
  SaleDate date NULL, VoidTime datetime NULL, TransactionNote varchar(255) NULL, AlreadyCalculateStock int DEFAULT 0, UpdateDate datetime NULL, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderTransaction LIKE OrderTransactionFront;
CREATE TABLE OrderDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int DEFAULT 0, ProductSetType int DEFAULT 0,
  Amount decimal(18,4) DEFAULT 0, OrderStatusID int DEFAULT 1, SaleMode int DEFAULT 1, OtherFoodName varchar(100) DEFAULT '', Price decimal(18,4) DEFAULT 0, VATType int DEFAULT 0,
  DiscountAllow int DEFAULT 0, PromotionPriceID int DEFAULT 0, PromotionNPriceID int DEFAULT 0, VoidStaffID int DEFAULT 0, HasServiceCharge int DEFAULT 0, OrderStaffID int DEFAULT 0,
  OrderComputerID int DEFAULT 0, OrderTableID int DEFAULT 0, PrintStatus int DEFAULT 0, PrinterID int DEFAULT 0, PrintGroup int DEFAULT 0, NoReprintOrder int DEFAULT 0,
  SubmitOrderDateTime datetime NULL, ProcessID int DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderDetail LIKE OrderDetailFront;
CREATE TABLE OrderDiscountDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderDiscountDetail LIKE OrderDiscountDetailFront;
CREATE TABLE OrderDetailPriceCalculateTemp (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderID int NOT NULL, FoodRetailPrice decimal(18,4) DEFAULT 0,
  FoodTotalPrice decimal(18,4) DEFAULT 0, CalculatePrice decimal(18,4) DEFAULT 0);
CREATE TABLE PayDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, PayTypeID int DEFAULT 0);
CREATE TABLE PayDetail LIKE PayDetailFront;
CREATE TABLE PayByVoucherFront (TransactionID int NOT NULL, ComputerID int NOT NULL, VoucherNo varchar(50) DEFAULT '');
CREATE TABLE PayByVoucher LIKE PayByVoucherFront;
CREATE TABLE OrderPromotionDiscountDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderPromotionDiscountDetail LIKE OrderPromotionDiscountDetailFront;
CREATE TABLE OrderProductSetLinkDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderSpaProductSetLinkDetail LIKE OrderProductSetLinkDetailFront;
CREATE TABLE OrderProductLinkDetail LIKE OrderProductSetLinkDetailFront;
CREATE TABLE OrderBookRecordFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderBookRecord LIKE OrderBookRecordFront;
CREATE TABLE OrderCommentLinkFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int DEFAULT 0, ProductCode varchar(50) DEFAULT '',
  Amount decimal(18,4) DEFAULT 0, ProductSetType int DEFAULT 0, ShopID int DEFAULT 0, CommentForOrderID int DEFAULT 0);
CREATE TABLE OrderCommentWithPriceDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int DEFAULT 0, ProductSetType int DEFAULT 0, OrderLinkID int DEFAULT 0);
CREATE TABLE OrderCommentDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, CommentID int DEFAULT 0, CommentCode varchar(50) DEFAULT '',
  Amount decimal(18,4) DEFAULT 0, ShopID int DEFAULT 0);
CREATE TABLE OrderStaffDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderStaffDetail LIKE OrderStaffDetailFront;
CREATE TABLE OrderTransactionOtherIncomeDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OtherIncomeID int DEFAULT 0);
CREATE TABLE OrderTransactionOtherIncomeDetail LIKE OrderTransactionOtherIncomeDetailFront;
CREATE TABLE SplitOrderTransactionFront (SplitTransactionID int NOT NULL, SplitComputerID int NOT NULL, TransactionID int DEFAULT 0, ComputerID int DEFAULT 0);
CREATE TABLE SplitOrderTransaction LIKE SplitOrderTransactionFront;
CREATE TABLE OrderPrintNoRecordFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, PrintNo int DEFAULT 0);
CREATE TABLE OrderPrintNoRecord LIKE OrderPrintNoRecordFront;
CREATE TABLE OrderCreateCouponVoucherFront (TransactionID int NOT NULL, ComputerID int NOT NULL, CouponNo varchar(50) DEFAULT '');
CREATE TABLE OrderCreateCouponVoucher LIKE OrderCreateCouponVoucherFront;
CREATE TABLE OrderProcessDetailFront (ProcessID int NOT NULL, ProductLevelID int NOT NULL, TransactionID int DEFAULT 0, ComputerID int DEFAULT 0, OrderDetailID int DEFAULT 0,
  OrderDate date NULL);
CREATE TABLE OrderProcessDetail LIKE OrderProcessDetailFront;
CREATE TABLE OrderTransactionDeliveryDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, SourceID int DEFAULT 0, DeliveryStatus int DEFAULT 0);
CREATE TABLE OrderTransactionDeliveryDetail LIKE OrderTransactionDeliveryDetailFront;
CREATE TABLE Delivery_TransferInTransactionFront (TransactionID int NOT NULL, ComputerID int NOT NULL, FromShopID int DEFAULT 0);
CREATE TABLE Delivery_TransferInTransaction LIKE Delivery_TransferInTransactionFront;
CREATE TABLE Delivery_DispatcherTaskLinkFront (TransactionID int NOT NULL, ComputerID int NOT NULL, TaskID int DEFAULT 0);
CREATE TABLE Delivery_DispatcherTaskLink LIKE Delivery_DispatcherTaskLinkFront;
CREATE TABLE Delivery_TransferOutTransactionFront (TransactionID int NOT NULL, ComputerID int NOT NULL);
CREATE TABLE Delivery_TransferOutTransaction LIKE Delivery_TransferOutTransactionFront;
CREATE TABLE OrderPrepaidTopupInfoFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL);
CREATE TABLE OrderPrepaidTopupInfo LIKE OrderPrepaidTopupInfoFront;
CREATE TABLE OrderSelectPromotionTemp (TransactionID int NOT NULL, ComputerID int NOT NULL);
CREATE TABLE OrderUnSelectComponent (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, MaterialID int NOT NULL, MaterialAmount decimal(18,4) DEFAULT 0);

-- Bill history, re-keyed after a duplicate entry
CREATE TABLE HistoryOfPrintBillDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, PrintDateTime datetime NULL);
CREATE TABLE HistoryOfChangeDetailSubmitOrder (TransactionID int NOT NULL, ComputerID int NOT NULL, ChangeDateTime datetime NULL);
CREATE TABLE HistoryOfMoveTable (TransactionID int NOT NULL, ComputerID int NOT NULL, ToTransactionID int DEFAULT 0, ToComputerID int DEFAULT 0, MoveDateTime datetime NULL);
CREATE TABLE HistoryOfMoveOrderDetail LIKE HistoryOfMoveTable;
CREATE TABLE HistoryOfCreateCouponVoucher (TransactionID int NOT NULL, ComputerID int NOT NULL, CreateDateTime datetime NULL);
CREATE TABLE HistoryOfCreateTransactionFromVoidTransaction LIKE HistoryOfCreateCouponVoucher;
CREATE TABLE HistoryOfChangePromotionDetail LIKE HistoryOfChangeDetailSubmitOrder;
CREATE TABLE HistoryOfRePrintOrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, RePrintDateTime datetime NULL);

-- Deposits
CREATE TABLE DepositOrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, DepositOrderID int NOT NULL, ProductID int DEFAULT 0, ProductSetType int DEFAULT 0,
  Amount decimal(18,4) DEFAULT 0, OrderStatusID int DEFAULT 0, OtherProductName varchar(100) DEFAULT '', Price decimal(18,4) DEFAULT 0, TotalRetailPrice decimal(18,4) DEFAULT 0,
  TotalPrice decimal(18,4) DEFAULT 0, SalePrice decimal(18,4) DEFAULT 0, VATType int DEFAULT 0, DiscountAllow int DEFAULT 0, PromotionPriceID int DEFAULT 0,
  PromotionNPriceID int DEFAULT 0, VoidStaffID int DEFAULT 0, HasServiceCharge int DEFAULT 0, OrderStaffID int DEFAULT 0, OrderComputerID int DEFAULT 0, OrderTableID int DEFAULT 0,
  PrintStatus int DEFAULT 0, PrinterID int DEFAULT 0, PrintGroup int DEFAULT 0, NoReprintOrder int DEFAULT 0, SubmitOrderDateTime datetime NULL);
CREATE TABLE DepositOrderProductLinkDetail LIKE OrderProductSetLinkDetailFront;
CREATE TABLE DepositOrderPromotionDiscountDetail LIKE OrderPromotionDiscountDetailFront;
CREATE TABLE DepositOrderCommentDetailLink LIKE OrderCommentLinkFront;
CREATE TABLE DepositOtherIncomeDetail LIKE OrderTransactionOtherIncomeDetailFront;
CREATE TABLE DepositPayByVoucher LIKE PayByVoucherFront;

-- Loyalty
CREATE TABLE OrderLoyaltyCardFront (TransactionID int NOT NULL, ComputerID int NOT NULL, CardNo varchar(50) DEFAULT '');
CREATE TABLE OrderLoyaltyCard LIKE OrderLoyaltyCardFront;
CREATE TABLE VSmart_GenerateDataInfoFront (TransactionID int NOT NULL, ComputerID int NOT NULL, SuccessSendToLoyalty int DEFAULT 0);
CREATE TABLE VSmart_OrderDetailFront (POS_TransactionID int NOT NULL, POS_ComputerID int NOT NULL, DataValue varchar(100) DEFAULT '');
CREATE TABLE VSmart_OrderDetail LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderMasterFront LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderMaster LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderPaymentDataFront LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderPaymentData LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderDiscountDataFront LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_OrderDiscountData LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_RedeemDetailFront LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_RedeemDetail LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_RedeemMasterFront LIKE VSmart_OrderDetailFront;
CREATE TABLE VSmart_RedeemMaster LIKE VSmart_OrderDetailFront;

-- Vouchers, kitchen display
CREATE TABLE EVoucher_UseInfoFront (TransactionID int NOT NULL, ComputerID int NOT NULL, VoucherSerialNumber varchar(50) NOT NULL, POS_ShopID int DEFAULT 0, SaleDate date NULL);
CREATE TABLE EVoucher_UseInfo LIKE EVoucher_UseInfoFront;
CREATE TABLE EVoucher_PurchaseVoucherDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, VoucherSerialNumber varchar(50) NOT NULL,
  POS_ShopID int DEFAULT 0, SaleDate date NULL);
CREATE TABLE EVoucher_PurchaseVoucherDetail LIKE EVoucher_PurchaseVoucherDetailFront;
CREATE TABLE Voucher_SyncLogFront (LogUDID varchar(50) NOT NULL, ShopID int DEFAULT 0, TransactionID int DEFAULT 0, ComputerID int DEFAULT 0, SyncStatus int DEFAULT 0);
CREATE TABLE Voucher_SyncLog LIKE Voucher_SyncLogFront;
CREATE TABLE KDS_OrderProcessHeaderFront (HeaderID int NOT NULL, ShopID int DEFAULT 0, OrderDate date NULL);
CREATE TABLE KDS_OrderProcessHeader LIKE KDS_OrderProcessHeaderFront;
CREATE TABLE KDS_OrderProcessDetailFront (DetailID int NOT NULL, ShopID int DEFAULT 0, OrderDate date NULL);
CREATE TABLE KDS_OrderProcessDetail LIKE KDS_OrderProcessDetailFront;
CREATE TABLE KDSTransactionDetailFront (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int DEFAULT 0, SaleDate date NULL);
CREATE TABLE KDSTransactionDetail LIKE KDSTransactionDetailFront;

-- Redeems
CREATE TABLE RedeemPointOrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int DEFAULT 0, StockInvID int DEFAULT 0, TransactionStatusID int DEFAULT 0,
  RedeemDate date NULL, AlreadyCalculateStock int DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE RedeemPointOrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int DEFAULT 0, Amount decimal(18,4) DEFAULT 0,
  IsCreateVoucherCoupon int DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));

-- Products, materials and stock inventories
CREATE TABLE Products (ProductID int NOT NULL, ProductDeptID int DEFAULT 0, PRIMARY KEY (ProductID));
CREATE TABLE ProductDept (ProductDeptID int NOT NULL, ProductGroupID int DEFAULT 0, PRIMARY KEY (ProductDeptID));
CREATE TABLE ProductGroup (ProductGroupID int NOT NULL, ProductGroupCode varchar(50) DEFAULT '', PRIMARY KEY (ProductGroupID));
CREATE TABLE ProductStockToInvSetting (StockInventoryCode varchar(50) NOT NULL, ForGroupCode varchar(50) NOT NULL);
CREATE TABLE SaleModeProductLevelProperty (SaleMode int NOT NULL, ProductLevelID int NOT NULL, StockToInvID int DEFAULT 0);
CREATE TABLE PComponentGroup (PGroupID int NOT NULL, ProductID int NOT NULL, SaleMode int DEFAULT 1, SetGroupNo int DEFAULT 0, StartDate date NULL, EndDate date NULL);
CREATE TABLE ProductComponent (PGroupID int NOT NULL, ProductID int NOT NULL, SaleMode int DEFAULT 1, MaterialID int NOT NULL, MaterialAmount decimal(18,4) DEFAULT 0);
CREATE TABLE Materials (MaterialID int NOT NULL, UnitSmallID int DEFAULT 0, Deleted int DEFAULT 0, PRIMARY KEY (MaterialID));
CREATE TABLE UnitSmall (UnitSmallID int NOT NULL, UnitSmallName varchar(50) DEFAULT '', PRIMARY KEY (UnitSmallID));
CREATE TABLE TableNo (TableID int NOT NULL, ZoneID int DEFAULT 0, PRIMARY KEY (TableID));
CREATE TABLE TableZone (ZoneID int NOT NULL, ShopID int DEFAULT 0, Deleted int DEFAULT 0, PRIMARY KEY (ZoneID));
CREATE TABLE PrinterByTableZone (PrinterID int NOT NULL, ZoneID int NOT NULL, StockInvID int DEFAULT 0);

-- Stock documents
CREATE TABLE Document (DocumentID int NOT NULL, ShopID int NOT NULL, ProductLevelID int DEFAULT 0, DocumentTypeID int DEFAULT 0, DocumentYear int DEFAULT 0,
  DocumentMonth int DEFAULT 0, DocumentNumber int DEFAULT 0, DocumentDate date NULL, DocumentStatus int DEFAULT 0, FromInvID int DEFAULT 0, InputBy int DEFAULT 0,
  UpdateBy int DEFAULT 0, ApproveBy int DEFAULT 0, InsertDate datetime NULL, UpdateDate datetime NULL, AlreadyExportToHQ int DEFAULT 0, IsUpdateDocDetail int DEFAULT 0,
  DocumentUDDID varchar(50) DEFAULT '', PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocumentID int NOT NULL, ShopID int NOT NULL, DocDetailID int NOT NULL, ProductID int DEFAULT 0, ProductUnit int DEFAULT 0,
  ProductAmount decimal(18,4) DEFAULT 0, UnitName varchar(50) DEFAULT '', UnitSmallAmount decimal(18,4) DEFAULT 0, UnitID int DEFAULT 0,
  ProductPricePerUnit decimal(18,4) DEFAULT 0, ProductNetPrice decimal(18,4) DEFAULT 0, PRIMARY KEY (DocumentID, ShopID, DocDetailID));
CREATE TABLE DocumentType (DocumentTypeID int NOT NULL, ShopID int NOT NULL, LangID int DEFAULT 1, ComputerID int DEFAULT 0, MovementInStock int DEFAULT 0,
  CalculateStandardProfitLoss int DEFAULT 0);
CREATE TABLE SaleVoidDocumentOrderDetailLink (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, SaleDocID int DEFAULT 0, SaleDocShopID int DEFAULT 0,
  SaleDocDetailID int DEFAULT 0, VoidDocID int DEFAULT 0, VoidDocShopID int DEFAULT 0, VoidDocDetailID int DEFAULT 0);
CREATE TABLE PaymentTypeMaterialDocument (PayTypeID int NOT NULL, SaleDocumentTypeID int DEFAULT 0, VoidDocumentTypeID int DEFAULT 0);

-- Sale documents
CREATE TABLE SaleDocumentFront (SaleDocumentID int NOT NULL, SaleDocShopID int NOT NULL, ProductLevelID int DEFAULT 0, DocumentTypeID int DEFAULT 0, DocumentDate date NULL,
  SaleFromComputerID int DEFAULT 0, PRIMARY KEY (SaleDocumentID, SaleDocShopID));
CREATE TABLE SaleDocumentHistory LIKE SaleDocumentFront;
CREATE TABLE SaleDocDetailFront (SaleDocumentID int NOT NULL, SaleDocShopID int NOT NULL, SaleDocDetailID int NOT NULL, TransactionID int DEFAULT 0, ComputerID int DEFAULT 0,
  OrderDetailID int DEFAULT 0, MaterialID int DEFAULT 0, UseSmallAmount decimal(18,4) DEFAULT 0, UnitName varchar(50) DEFAULT '', UnitID int DEFAULT 0,
  MaterialPricePerUnit decimal(18,4) DEFAULT 0, MaterialNetPrice decimal(18,4) DEFAULT 0, PRIMARY KEY (SaleDocumentID, SaleDocShopID, SaleDocDetailID));
CREATE TABLE SaleDocDetailHistory LIKE SaleDocDetailFront;
CREATE TABLE MaxSaleDocumentDetailID (SaleDocumentID int NOT NULL, SaleDocShopID int NOT NULL, SaleDocDetailID int DEFAULT 0, PRIMARY KEY (SaleDocumentID, SaleDocShopID));
CREATE TABLE SaleDocumentSummaryLog (LogID int NOT NULL, StockInvID int NOT NULL, LogDateTime datetime NULL, IsFromLastSaleDate int DEFAULT 0, StartDocumentDate date NULL,
  EndDocumentDate date NULL, StaffID int DEFAULT 0, PRIMARY KEY (LogID, StockInvID));
