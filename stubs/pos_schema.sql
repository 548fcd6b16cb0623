-- Stand-in for the POS's own tables in its database, which the POS creates: one shop, no till
-- licensed for the M-Pesa add-on (product 714) yet, and the digital-payment history.
CREATE TABLE med_shop_mast (MSM_CUSTOMERID NVARCHAR(50));
INSERT INTO med_shop_mast (MSM_CUSTOMERID) VALUES ('C1001');
CREATE TABLE med_addon_lic_user_dtl (user_name NVARCHAR(50), prod_code INT, active INT);
CREATE TABLE MED_DIGITAL_TRAN_HISTORY (
    MDTH_VENDOR_CODE INT,
    MDTH_CTR_CODE NVARCHAR(50),
    MDTH_TRAN_DATETIME DATETIME,
    MDTH_PAY_TYPE NVARCHAR(20),
    MDTH_TXNID NVARCHAR(100),
    MDTH_REF_NO NVARCHAR(50),
    MDTH_TRAN_AMOUNT DECIMAL(18, 2),
    MDTH_TRAN_STATUS INT,
    MDTH_TRAN_RESPONSE NVARCHAR(4000),
    MDTH_POS_TRAN_STATUS NVARCHAR(5),
    MDTH_RESPONSE_ID INT
);
