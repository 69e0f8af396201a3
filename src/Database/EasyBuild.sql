-- EasyBuild: the tables, view and procedure that DaldeNix uses.
CREATE TABLE Job (
    Job_No VARCHAR(40) PRIMARY KEY,
    ClientCompanyID INT NULL,
    JobSource INT NULL
)
GO
CREATE VIEW EHAJobView AS SELECT Job_No, ClientCompanyID, JobSource FROM Job
GO
-- The payment-gateway transaction log: each digital order, and the receipt written back to it.
CREATE TABLE PaymentGatewayTransaction (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    JobID INT NOT NULL,
    vpc_Command VARCHAR(20) NOT NULL,
    vpc_MerchTxnRef VARCHAR(40) NOT NULL UNIQUE,
    vpc_OrderInfo VARCHAR(40) NOT NULL,
    vpc_Amount VARCHAR(12) NOT NULL,
    vpc_Merchant VARCHAR(16) NOT NULL,
    vpc_Version VARCHAR(8) NOT NULL,
    DigitallyComplete BIT NOT NULL DEFAULT 0,
    Validated BIT NULL,
    Success BIT NULL,
    ResponseCode VARCHAR(2) NULL,
    TransactionNo VARCHAR(20) NULL,
    Message VARCHAR(200) NULL,
    ACQResponse VARCHAR(4) NULL,
    ReceiptNo VARCHAR(20) NULL,
    BatchNo VARCHAR(20) NULL,
    AuthID VARCHAR(10) NULL,
    CardCode VARCHAR(4) NULL,
    AVSResult VARCHAR(20) NULL,
    ACQAVSResult VARCHAR(4) NULL,
    CSCResult VARCHAR(20) NULL,
    ACQCSCResult VARCHAR(4) NULL
)
GO
CREATE PROCEDURE prUPD_PaymentGatewayTransaction
    @RecordID INT, @Validated BIT, @Success BIT, @ResponseCode VARCHAR(2), @TransactionNo VARCHAR(20),
    @Message VARCHAR(200), @ACQResponse VARCHAR(4), @ReceiptNo VARCHAR(20), @BatchNo VARCHAR(20),
    @AuthID VARCHAR(10), @CardCode VARCHAR(4), @AVSResult VARCHAR(20), @ACQAVSResult VARCHAR(4),
    @CSCResult VARCHAR(20), @ACQCSCResult VARCHAR(4)
AS
UPDATE PaymentGatewayTransaction SET
    Validated = @Validated, Success = @Success, ResponseCode = @ResponseCode,
    TransactionNo = @TransactionNo, Message = @Message, ACQResponse = @ACQResponse,
    ReceiptNo = @ReceiptNo, BatchNo = @BatchNo, AuthID = @AuthID, CardCode = @CardCode,
    AVSResult = @AVSResult, ACQAVSResult = @ACQAVSResult, CSCResult = @CSCResult,
    ACQCSCResult = @ACQCSCResult,
    DigitallyComplete = CASE WHEN @Success = 1 THEN 1 ELSE DigitallyComplete END
WHERE ID = @RecordID
GO
