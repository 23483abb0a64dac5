-- The SND posting catalog (DataConnectionString_SND_POSTING): the tables that garsaLor reaches
-- through dbConnection_SND_POSTING. Loaded by the SQL Server stand-in as catalog ERP_SND.

CREATE TABLE SndHoProduct (
    PROD_ID nvarchar(50) NOT NULL PRIMARY KEY,
    PROD_CODE nvarchar(50) NULL,
    PROD_NAME nvarchar(200) NULL,
    PROD_SHORT_NAME nvarchar(100) NULL,
    COMPOSITE nvarchar(10) NULL,
    BATCH_ITEM nvarchar(10) NULL,
    SCHEDULED nvarchar(10) NULL,
    UCP varchar(10) NULL,
    PROD_EXP_MONTH int NULL,
    PROD_IDENTITY nvarchar(50) NULL,
    UOM nvarchar(20) NULL,
    BATCH_MASK nvarchar(50) NULL,
    SO_UOM nvarchar(20) NULL,
    SO_UNITS numeric(18,4) NULL,
    GRA_UOM nvarchar(20) NULL,
    GRA_UNITS numeric(18,4) NULL,
    WEIGHT numeric(18,4) NULL,
    VOLUME numeric(18,4) NULL,
    PROD_NEAR_EXP_MONTH int NULL,
    SHIPPER_ID nvarchar(50) NULL,
    SHIPPER_UNITS numeric(18,4) NULL,
    RgaUOM nvarchar(20) NULL,
    RgaUnits numeric(18,4) NULL,
    ISACTIVE nvarchar(10) NULL,
    PACKS_PER_CARTON numeric(18,4) NULL,
    CARTON_PER_SHIPPER numeric(18,4) NULL,
    STCK_MARGIN nvarchar(20) NULL,
    ISCOMBI_PACK nvarchar(10) NULL,
    ISSYSTEM int NULL
)
GO

CREATE TABLE SndHoProductAttribute (
    PROD_ID nvarchar(50) NULL,
    PROD_ANAL_ID bigint NULL,
    PROD_ATTB_ID nvarchar(50) NULL
)
GO

CREATE TABLE SndHoProductCombination (
    PROD_ID nvarchar(50) NULL,
    COMP_PROD_ID bigint NULL,
    QTY numeric(18,4) NULL,
    FREE_QTY numeric(18,4) NULL
)
GO

CREATE TABLE SndBatchRate (
    prod_ID varchar(50) NULL,
    loc_ID varchar(20) NULL,
    BATCH_ID varchar(50) NULL,
    STATE_ID varchar(20) NULL,
    RATE1 numeric(18,4) NULL,
    RATE2 numeric(18,4) NULL,
    RATE3 numeric(18,4) NULL,
    RATE4 numeric(18,4) NULL,
    RATE5 numeric(18,4) NULL,
    RATE6 numeric(18,4) NULL,
    RATE7 numeric(18,4) NULL,
    RATE8 numeric(18,4) NULL,
    RATE9 numeric(18,4) NULL,
    MRP numeric(18,4) NULL,
    NRP numeric(18,4) NULL,
    UED numeric(18,4) NULL,
    TRF numeric(18,4) NULL
)
GO

CREATE TABLE SNDDOCUMENT (
    DOC_ID varchar(50) NULL,
    LOC_ID varchar(20) NULL,
    COM_ID varchar(20) NULL,
    LOB_ID varchar(20) NULL,
    DOC_TYPE varchar(10) NULL,
    DOC_SUB_TYPE varchar(10) NULL,
    DOC_NO varchar(20) NULL,
    USER_DOC_NO varchar(20) NULL,
    YEAR_ID varchar(20) NULL,
    DOC_DATE datetime NULL,
    REMARKS nvarchar(500) NULL,
    TAG_NO varchar(50) NULL,
    USER_ID varchar(50) NULL,
    SYS_DATE datetime NULL,
    REF_ID varchar(50) NULL,
    CURRENCYID uniqueidentifier NULL,
    ExchangeRate numeric(18,4) NULL
)
GO

CREATE TABLE sndhoaccountingyear (
    Year_ID varchar(20) NULL,
    year_begin datetime NULL,
    year_end datetime NULL
)
GO

CREATE TABLE SndHOLocation (
    LOC_ID varchar(20) NULL,
    LOC_ACC_ID varchar(50) NULL,
    COM_ID varchar(20) NULL,
    LOC_STATE varchar(100) NULL,
    LOC_NAME nvarchar(200) NULL,
    LOC_ACTIVE varchar(1) NULL
)
GO

CREATE TABLE SndIBISCounter (
    MODULE_ID varchar(20) NULL,
    COM_ID varchar(20) NULL,
    LOC_ID varchar(20) NULL,
    LOB_ID varchar(20) NULL,
    DOC_TYPE varchar(10) NULL,
    DOC_SUB_TYPE varchar(10) NULL,
    YEAR_ID varchar(20) NULL,
    SRNO int NULL,
    Last_Transact_Date datetime NULL,
    SERIES_START int NULL
)
GO

CREATE TABLE sndStockLedger (
    DOC_ID varchar(50) NULL,
    SEQ_ID varchar(10) NULL,
    PROD_ID varchar(50) NULL,
    LOC_ID varchar(20) NULL,
    COM_ID varchar(20) NULL,
    LOB_ID varchar(20) NULL,
    BATCH_ID varchar(50) NULL,
    ACC_ID varchar(50) NULL,
    INDENT_ID varchar(50) NULL,
    COMPOSITE char(1) NULL,
    DOC_DATE datetime NULL,
    REF_QTY numeric(18,4) NULL,
    FREE_QTY numeric(18,4) NULL,
    IN_QTY numeric(18,4) NULL,
    OUT_QTY numeric(18,4) NULL,
    RATE numeric(18,4) NULL,
    SOURCE varchar(10) NULL,
    REASON_ID varchar(50) NULL,
    TAX_RATE numeric(18,4) NULL,
    OCT_RATE numeric(18,4) NULL,
    DISC_RATE numeric(18,4) NULL,
    DISC_PRICE numeric(18,4) NULL,
    SO_UNITS numeric(18,4) NULL,
    SHIPPER_NO numeric(18,4) NULL,
    MRP numeric(18,4) NULL,
    NRP numeric(18,4) NULL,
    UED numeric(18,4) NULL,
    INST_SP_PRICE numeric(18,4) NULL,
    SCHEME_SPECIAL_PRICE numeric(18,4) NULL,
    SCHEME_TYPE varchar(20) NULL,
    IF_NEAR_EXPIRY_ALLOCATION char(1) NULL,
    IS_TPG char(1) NULL,
    SCHEME_NO varchar(50) NULL,
    MFG_DATE datetime NULL,
    EXP_DATE datetime NULL,
    TRF numeric(18,4) NULL,
    RATE1 numeric(18,4) NULL,
    RATE2 numeric(18,4) NULL,
    RATE3 numeric(18,4) NULL,
    RATE4 numeric(18,4) NULL,
    RATE5 numeric(18,4) NULL,
    RATE6 numeric(18,4) NULL,
    RATE7 numeric(18,4) NULL,
    RATE8 numeric(18,4) NULL,
    RATE9 numeric(18,4) NULL,
    GRACE_PERIOD numeric(18,4) NULL,
    IS_UCP char(1) NULL,
    CARTONS numeric(18,4) NULL,
    LOOSES numeric(18,4) NULL,
    PO_ID uniqueidentifier NULL,
    PO_NO varchar(50) NULL,
    SP_DISC numeric(18,4) NULL,
    DISC_PER numeric(18,4) NULL
)
GO


-- read by dsProductHold.CmdsndTransfer_Click_Qty and dsISTM.CmdsndTransfer_Click_Qty on the SND posting connection
-- (lobID 'F0D8FCC4-...'): the SND code of the line of business the stock transfers are posted under
CREATE TABLE comLineOfBusiness (
    LOBID uniqueidentifier NOT NULL PRIMARY KEY,
    LOBCODE nvarchar(50) NULL,
    LOBNAME nvarchar(200) NULL,
    snd_lob_ID varchar(20) NULL
)
GO

INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME, snd_lob_ID) VALUES ('F0D8FCC4-1834-4CB2-A9B0-32C9996CEA20', 'PH', 'Pharma', 'PH')
GO
