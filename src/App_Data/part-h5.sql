-- Helper h5: store issues (requisition, direct, store-to-store, department), delivery challan, pending requisitions.

-- Outlets (wards, pharmacies, departments) that requisition from and receive issues of a store, with their drug licence.
CREATE TABLE IF NOT EXISTS outlet (
    OU_CODE VARCHAR(20) NOT NULL PRIMARY KEY,
    OUC_DESC VARCHAR(100)
);
ALTER TABLE outlet ADD COLUMN IF NOT EXISTS PHC_DLNO1 VARCHAR(50);
ALTER TABLE outlet ADD COLUMN IF NOT EXISTS PHC_DLNO2 VARCHAR(50);
ALTER TABLE outlet ADD COLUMN IF NOT EXISTS PHC_DLNO3 VARCHAR(50);
ALTER TABLE outlet ADD COLUMN IF NOT EXISTS PHC_DLNO4 VARCHAR(50);
ALTER TABLE outlet ADD COLUMN IF NOT EXISTS PHD_DLDATE DATE;

-- Medicine categories: MCC_BATCHRQD 'N' = the items of the category are not kept by batch.
CREATE TABLE IF NOT EXISTS medcategory (
    MC_CODE VARCHAR(20) NOT NULL PRIMARY KEY,
    MCC_DESC VARCHAR(100),
    MCC_ALIAS VARCHAR(50)
);
ALTER TABLE medcategory ADD COLUMN IF NOT EXISTS MCC_BATCHRQD CHAR(1);

-- Racks of the store where an item is kept.
CREATE TABLE IF NOT EXISTS rack (
    RK_CODE VARCHAR(20) NOT NULL PRIMARY KEY,
    RKC_DESC VARCHAR(100)
);

ALTER TABLE item ADD COLUMN IF NOT EXISTS MC_CODE VARCHAR(20);
ALTER TABLE item ADD COLUMN IF NOT EXISTS RK_CODE VARCHAR(20);

-- Requisitions (indents) of an outlet to a store. Unit types: N numbers, S strips/packs, B boxes.
CREATE TABLE IF NOT EXISTS storerequisition (
    SRC_SLNO VARCHAR(20) NOT NULL PRIMARY KEY,
    SR_NO VARCHAR(30),
    SRD_DATE DATETIME,
    PSC_CODE VARCHAR(20),
    OU_CODE VARCHAR(20),
    SRC_REQUEST VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS storerequisitiondetail (
    SRC_SLNO VARCHAR(20) NOT NULL,
    SRN_LINENO INT NOT NULL,
    IT_CODE VARCHAR(20),
    SRC_UOMTYPE CHAR(1),
    SRN_UOMQTY DECIMAL(18,3),
    SRN_QTY DECIMAL(18,3),
    PRIMARY KEY (SRC_SLNO, SRN_LINENO)
);

-- Issues of a store. SIC_TYPE: 'S' against a requisition (SRC_SLNO), 'D' direct to an outlet,
-- 'SS' to another store (TO_PSC_CODE), 'DP' to a department (outlet).
CREATE TABLE IF NOT EXISTS storeissue (
    SIC_SLNO VARCHAR(20) NOT NULL PRIMARY KEY,
    SI_NO VARCHAR(30),
    SIC_TYPE VARCHAR(2),
    SID_DATE DATETIME,
    PSC_CODE VARCHAR(20),
    OU_CODE VARCHAR(20),
    TO_PSC_CODE VARCHAR(20),
    SRC_SLNO VARCHAR(20),
    SIC_INDENTNO VARCHAR(30),
    SIC_ISSUEDBY VARCHAR(100),
    SIC_RECVDBY VARCHAR(100)
);

-- One line per issued batch. SRN_LINENO: the requisition line it serves (type 'S'); SIN_REQQTY: the
-- quantity asked for a direct or store-to-store issue. SIN_QTY and SIN_REQQTY are in numbers,
-- SIN_UOMQTY in the unit SIC_UOMTYPE. TX_CODE: the GST of the line (tax.TXN_PURPER, half SGST, half CGST).
CREATE TABLE IF NOT EXISTS storeissuedetail (
    SIC_SLNO VARCHAR(20) NOT NULL,
    SIN_LINENO INT NOT NULL,
    SRN_LINENO INT,
    IT_CODE VARCHAR(20),
    ITD_BATCHNO VARCHAR(30),
    ITD_EXPDATE DATE,
    SIC_UOMTYPE CHAR(1),
    SIN_UOMQTY DECIMAL(18,3),
    SIN_QTY DECIMAL(18,3),
    SIN_REQQTY DECIMAL(18,3),
    ITN_PRATE DECIMAL(18,4),
    ITN_MRP DECIMAL(18,4),
    ITN_ORIGINALMRP DECIMAL(18,4),
    SIN_DISPER DECIMAL(9,3),
    TX_CODE VARCHAR(20),
    PRIMARY KEY (SIC_SLNO, SIN_LINENO)
);
