-- The booth-rental database that the vendor data layer (src/) reads and writes, in its plainest
-- working form: the tables and columns that its SQL names, the functions and the procedure that it
-- calls, and the settings row. Written for the PostgreSQL behind the stand-in SQL Server
-- (stubs/SqlServer), which loads it after stubs/SqlServer/TSql.sql.
-- Column types follow their prefixes: _seq_/_num_ integer, _txt_ varchar, _bln_ bit (boolean),
-- _dtm_ datetime, _cur_ money (numeric(19,4)), _mem_ text.

CREATE SCHEMA dbo;

CREATE TABLE Vendors (
    ven_seq_VendorId integer PRIMARY KEY,
    ven_txt_VendorName varchar,
    ven_txt_CompanyName varchar,
    ven_txt_Address1 varchar,
    ven_txt_City varchar,
    ven_txt_State varchar,
    ven_num_CountryCode integer,
    ven_txt_ZipCode varchar,
    ven_txt_TelePhone varchar,
    ven_txt_PhoneExtension varchar,
    ven_txt_CellPhone varchar,
    ven_txt_Fax varchar,
    ven_txt_EmailAddr varchar,
    ven_txt_Website varchar,
    ven_txt_AccountType varchar,
    ven_txt_DriverLicenseNo varchar,
    ven_dtm_DriverLicenseExpiryDate timestamp,
    ven_dtm_VendorSinceDate timestamp,
    ven_txt_LicensePhotoFile bytea,
    ven_cur_OnAccount numeric(19,4) NOT NULL DEFAULT 0,
    ven_bln_PublicVendor boolean NOT NULL DEFAULT false,
    ven_bln_ExcludeAutoMonthlyRenewal boolean NOT NULL DEFAULT false,
    ven_bln_ExemptSalesTax boolean NOT NULL DEFAULT false,
    ven_bln_ExemptSecondTax boolean NOT NULL DEFAULT false,
    ven_bln_ExemptLateFee boolean NOT NULL DEFAULT false,
    ven_bln_ExemptResaleNo boolean NOT NULL DEFAULT false,
    ven_bln_Hold boolean NOT NULL DEFAULT false,
    ven_bln_InActive boolean NOT NULL DEFAULT false
);

CREATE TABLE AccountReceipts (
    arc_seq_AccountReceiptId integer PRIMARY KEY,
    arc_bln_ReservedOnly boolean NOT NULL DEFAULT false
);

CREATE TABLE RentalType (
    ren_num_RentalTypeId integer PRIMARY KEY,
    ren_txt_Description varchar
);

CREATE TABLE BoothRentalDates (
    brd_txt_BoothNumber varchar,
    brd_txt_BoothType varchar,
    brd_num_VendorId integer,
    brd_num_RentalType integer,
    brd_num_AccountReceiptId integer,
    brd_num_DeletionLog integer DEFAULT 0,
    brd_dtm_RentalDate timestamp,
    brd_bln_Vacation boolean NOT NULL DEFAULT false,
    brd_bln_Absentee boolean NOT NULL DEFAULT false
);

CREATE TABLE WeeklyRentalCharges (wrc_txt_BoothType varchar);
CREATE TABLE MonthlyRentalCharges (mrc_txt_BoothType varchar);

CREATE TABLE VendorCheckIn (
    vci_num_VendorId integer,
    vci_txt_BoothNumber varchar,
    vci_dtm_CheckInDate timestamp,
    vci_bln_OtherItem boolean NOT NULL DEFAULT false
);

CREATE TABLE WeeklyRentals (
    wrn_txt_BoothNumber varchar,
    wrn_txt_BoothType varchar,
    wrn_num_VendorId integer,
    wrn_num_ProductId integer,
    wrn_num_DeletionLog integer DEFAULT 0,
    wrn_dtm_RentalWeekday timestamp,
    wrn_dtm_AbsentDay timestamp DEFAULT '1900-01-01',
    wrn_bln_BoothReserved boolean NOT NULL DEFAULT false
);

CREATE TABLE MonthlyRentals (
    mrn_txt_BoothNumber varchar,
    mrn_txt_BoothType varchar,
    mrn_num_VendorId integer,
    mrn_num_Category integer,
    mrn_txt_RentalYearMonth varchar,
    mrn_dtm_RentalStartDate timestamp,
    mrn_dtm_RentalEndDate timestamp,
    mrn_dtm_AbsentDay timestamp DEFAULT '1900-01-01',
    mrn_bln_BoothReserved boolean NOT NULL DEFAULT false,
    mrn_bln_Deleted boolean NOT NULL DEFAULT false
);

CREATE TABLE CombinedWeeklyRentals (
    cwr_txt_BoothNumber varchar,
    cwr_num_VendorId integer,
    cwr_dtm_RentalWeekday timestamp,
    cwr_dtm_RentalStartDate timestamp,
    cwr_dtm_RentalEndDate timestamp,
    cwr_dtm_AbsentDay timestamp DEFAULT '1900-01-01',
    cwr_bln_BoothReserved boolean NOT NULL DEFAULT false,
    cwr_bln_Deleted boolean NOT NULL DEFAULT false
);

CREATE TABLE CombinedMonthlyRentals (
    cmr_txt_BoothNumber varchar,
    cmr_num_VendorId integer,
    cmr_txt_RentalYearMonth varchar,
    cmr_dtm_RentalStartDate timestamp,
    cmr_dtm_RentalEndDate timestamp,
    cmr_dtm_AbsentDay timestamp DEFAULT '1900-01-01',
    cmr_bln_BoothReserved boolean NOT NULL DEFAULT false,
    cmr_bln_Deleted boolean NOT NULL DEFAULT false
);

CREATE TABLE DailyRentals (
    drn_txt_BoothNumber varchar,
    drn_dtm_RentalDay timestamp,
    drn_num_DeletionLog integer DEFAULT 0,
    drn_bln_CloseOut boolean NOT NULL DEFAULT false
);

CREATE TABLE OnHoldSpaces (
    ohs_txt_BoothNumber varchar,
    ohs_dtm_OnHoldDay timestamp,
    ohs_bln_Rented boolean NOT NULL DEFAULT false,
    ohs_bln_Deleted boolean NOT NULL DEFAULT false
);

CREATE TABLE MonthEndingDates (
    med_txt_YearMonth varchar,
    med_dtm_MonthEndDate timestamp
);

CREATE TABLE Sysparms (
    spm_num_MarketId integer,
    spm_txt_MarketName varchar,
    spm_bln_CombMonthBookingEndDate boolean NOT NULL DEFAULT false,
    spm_bln_MonthlyBookingEndDate boolean NOT NULL DEFAULT false,
    spm_num_MaxReservedWeeks integer,
    spm_num_MaxReservedMonths integer,
    spm_num_MaxBookingWeeks integer,
    spm_num_WeekEndDay integer,
    spm_bln_ApplyLateFee boolean NOT NULL DEFAULT false,
    spm_bln_SpecifyVendorId boolean NOT NULL DEFAULT false,
    spm_cur_LateFeeAmount numeric(19,4) NOT NULL DEFAULT 0,
    spm_num_LateFeeDay integer
);

CREATE TABLE Categories (
    cat_seq_CategoryId integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    cat_txt_CategoryDescr varchar
);

CREATE TABLE Products (
    prd_seq_ProductId integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    prd_txt_ProductDescr varchar,
    prd_num_CategoryId integer
);

CREATE TABLE VendorProducts (
    vpr_num_VendorId integer,
    vpr_num_ProductId integer,
    vpr_num_Priority integer DEFAULT 1
);

CREATE TABLE Zipcode (
    zip_txt_ZipCode varchar PRIMARY KEY,
    zip_txt_City varchar,
    zip_txt_State varchar,
    zip_txt_StateCode varchar,
    zip_num_CountryCode integer
);

CREATE TABLE DiscountPlans (dpl_seq_Id integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY);

CREATE TABLE VendorDiscountPlans (
    vpl_num_VendorId integer,
    vpl_num_PlanId integer
);

CREATE TABLE VendorNotes (
    vno_seq_NotesId integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    vno_num_VendorId integer,
    vno_dtm_EntryDate timestamp,
    vno_mem_Notes text,
    vno_num_UserId integer
);

CREATE TABLE Users (
    usr_num_UserId integer PRIMARY KEY,
    usr_txt_Name varchar
);

-- The day flags (named from the weekday, e.g. mrn_bln_Friday) and a charge column for every
-- month and weekday abbreviation (e.g. wrc_cur_MarFriCharge).
DO $$
DECLARE
    day text;
    month text;
    flags text;
BEGIN
    FOREACH day IN ARRAY ARRAY['Sunday', 'Monday', 'Tuesday', 'Wednesday', 'Thursday', 'Friday', 'Saturday'] LOOP
        FOREACH flags IN ARRAY ARRAY['Sysparms spm', 'MonthlyRentals mrn', 'CombinedMonthlyRentals cmr', 'CombinedWeeklyRentals cwr'] LOOP
            EXECUTE format('ALTER TABLE %s ADD COLUMN %s_bln_%s boolean NOT NULL DEFAULT false',
                           split_part(flags, ' ', 1), split_part(flags, ' ', 2), day);
        END LOOP;
        FOREACH month IN ARRAY ARRAY['Jan', 'Feb', 'Mar', 'Apr', 'May', 'Jun', 'Jul', 'Aug', 'Sep', 'Oct', 'Nov', 'Dec'] LOOP
            EXECUTE format('ALTER TABLE WeeklyRentalCharges ADD COLUMN wrc_cur_%1$s%2$sCharge numeric(19,4), ADD COLUMN awrc_cur_%1$s%2$sCharge numeric(19,4)',
                           month, left(day, 3));
            EXECUTE format('ALTER TABLE MonthlyRentalCharges ADD COLUMN mrc_cur_%s%sCharge numeric(19,4)', month, left(day, 3));
        END LOOP;
    END LOOP;
END $$;

-- The market's settings: market 1, every day a market day, no reservation limits, no late fee.
INSERT INTO Sysparms (spm_num_MarketId, spm_txt_MarketName, spm_num_MaxReservedWeeks, spm_num_MaxReservedMonths,
                      spm_num_MaxBookingWeeks, spm_num_WeekEndDay, spm_num_LateFeeDay,
                      spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday)
VALUES (1, 'Market', 0, 0, 0, 0, 1, true, true, true, true, true, true, true);

-- dbo.WEEKDAY(date, firstday): 1 ... 7 counted from firstday (1 = Sunday, 2 = Monday).
CREATE FUNCTION dbo.WEEKDAY(timestamp, integer) RETURNS integer LANGUAGE sql IMMUTABLE
    AS 'SELECT (extract(dow FROM $1)::integer + 7 - ($2 - 1)) % 7 + 1';

-- dbo.GetDatetoYM(date, datepart, number): yyyyMM of the date moved by number dateparts.
CREATE FUNCTION dbo.GetDatetoYM(timestamp, text, integer) RETURNS varchar LANGUAGE sql IMMUTABLE
    AS $$SELECT to_char(tsql_dateadd($2, $3, $1), 'YYYYMM')$$;

CREATE FUNCTION dbo.f_BinaryToBase64(bytea) RETURNS varchar LANGUAGE sql IMMUTABLE
    AS $$SELECT translate(encode($1, 'base64'), E'\n', '')$$;

-- The vendor's late fee: the amount, the day of this month it applies from, and whether today
-- has reached it. Only when late fees apply, the vendor owes (balances are stored negated) and
-- is not exempt; otherwise 0, no date and false. No row for an unknown vendor.
CREATE FUNCTION MRA_VendorLateFeeAmount(p_VendorId integer)
    RETURNS TABLE (LateFeeAmount numeric(19,4), LateFeeDate timestamp, ApplyLateFee boolean) LANGUAGE sql STABLE AS $$
    SELECT CAST(CASE WHEN applies THEN amount ELSE 0 END AS numeric(19,4)),
           CASE WHEN applies THEN due END,
           applies AND localtimestamp >= due
    FROM (SELECT s.spm_bln_ApplyLateFee AND v.ven_cur_OnAccount < 0 AND NOT v.ven_bln_ExemptLateFee AS applies,
                 s.spm_cur_LateFeeAmount AS amount,
                 date_trunc('month', localtimestamp) + (s.spm_num_LateFeeDay - 1) * interval '1 day' AS due
          FROM Vendors v, Sysparms s
          WHERE v.ven_seq_VendorId = p_VendorId) fee
$$;
