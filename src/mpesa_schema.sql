-- The library's own tables in the POS database: the counters' M-Pesa configuration, and the
-- queue of payment requests that the gateway's callback completes. paymentFrm inserts into
-- MPESA_PROCESS_QUEUE by position, so its columns keep this order.
CREATE TABLE MPESA_INTG_DTL (
    MPID_MACID NVARCHAR(50),
    MPID_BUS_CODE NVARCHAR(50),
    MPID_SPID NVARCHAR(50),
    MPID_SPPWD NVARCHAR(50),
    MPID_TS NVARCHAR(20),
    MPID_HASH_PWD NVARCHAR(100),
    MPID_COUNTER_NAME NVARCHAR(50),
    MPID_AUTH_TOKEN NVARCHAR(200)
);
CREATE TABLE MPESA_PROCESS_QUEUE (
    MPQ_NS_ID NVARCHAR(50),
    MPQ_MOBILE_NO NVARCHAR(20),
    MPQ_JSON_MSG NVARCHAR(4000),
    MPQ_STATUS NVARCHAR(20)
);
