-- The sales database's tables and columns that DayEndMail reads, in plain T-SQL.
-- OrdExportedDayEnd is created by the program itself.
CREATE TABLE control (branch nvarchar(50), compname1 nvarchar(100), Tel nvarchar(50), branchcode nvarchar(10));
CREATE TABLE ModuleName (mCaption nvarchar(50), mValue nvarchar(100));
CREATE TABLE salepurchase1 (vdt datetime, vtyp nvarchar(2), vno int, trntype nvarchar(2), status nvarchar(1), acno int, slcd nvarchar(2),
    Amt01 decimal(18,2), disamtit decimal(18,2), amt decimal(18,2), disamt decimal(18,2), taxamt decimal(18,2), OrdNo int,
    GSTVno nvarchar(20), sman int, localcent nvarchar(1), RnCn nvarchar(1), Pbillno nvarchar(10));
CREATE TABLE salepurchase2 (vdt datetime, Vtype nvarchar(2), vno int, trntype nvarchar(2), itemc int,
    CGSTAmt decimal(18,2), SGSTAmt decimal(18,2), IGSTAmt decimal(18,2));
CREATE TABLE sp1gstsumm (Vdt datetime, Vtype nvarchar(2), vno int, Billamt decimal(18,2), rndamt decimal(18,2),
    cgsttax decimal(18,2), Sgsttax decimal(18,2), Igsttax decimal(18,2));
CREATE TABLE porder (ordno int, odt datetime, itemc int, qty decimal(18,2), QtyRecd decimal(18,2), tag nvarchar(1), PurVno int, PurVdt datetime);
CREATE TABLE PorderCount (OrdNo nvarchar(20), odt datetime, sman int, tag nvarchar(1));
CREATE TABLE FtpDataUPD (vdt datetime, itemc int);
CREATE TABLE SALELOSSOFITEM (vdt datetime, itemc int);
CREATE TABLE acm (code int, slcd nvarchar(2), name nvarchar(100), Altercode nvarchar(20));
CREATE TABLE AcmExtra (code int, slcd nvarchar(2), CustCat int);
CREATE TABLE master (code int, slcd nvarchar(2), name nvarchar(100), altercode nvarchar(20));
CREATE TABLE item (code int, barcode nvarchar(30), name nvarchar(100), compcode int, Compname nvarchar(100), Pic nvarchar(20), userid nvarchar(20),
    mrp decimal(18,2), Srate decimal(18,2), Opqty decimal(18,2), Clqty decimal(18,2), status nvarchar(1), Flag nvarchar(10), vdt datetime);
CREATE TABLE company (code int, name nvarchar(100), compgroup int);
CREATE TABLE companygroup (code int, name nvarchar(100));
CREATE TABLE StockMST (vdt datetime, itemc int, Qty decimal(18,2));
CREATE TABLE fifo (Itemc int, Batch nvarchar(20), Expiry nvarchar(4), Scm1 int, Scm2 int, QScmPer decimal(18,2), QScmQty decimal(18,2),
    BQty decimal(18,2), PeriodicScm nvarchar(1), ScmTo datetime);
