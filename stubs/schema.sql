-- Stand-in for the host's database: only the tables and columns the plug-ins read or write (SQLite).
CREATE TABLE SAFSettings (IDSAFUser INTEGER NOT NULL DEFAULT 0, Module TEXT NOT NULL, Name TEXT NOT NULL, Value TEXT,
  PRIMARY KEY (IDSAFUser, Module, Name));
CREATE TABLE SAFUser (ID INTEGER PRIMARY KEY, Name TEXT, IDEREmployee INTEGER);
CREATE TABLE SAFLog (ID INTEGER PRIMARY KEY, IDSAFUser INTEGER, Action INTEGER, TableName TEXT, RecordID INTEGER, Text TEXT,
  LogTime TEXT DEFAULT CURRENT_TIMESTAMP);
-- ExchangeRate: the currency's rate against the base currency, which a new document takes.
CREATE TABLE GRCurrency (ID INTEGER PRIMARY KEY, CODE TEXT NOT NULL, ExchangeRate DOUBLE NOT NULL DEFAULT 1);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT);
CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, BANKACCNO TEXT, NAME TEXT);
CREATE TABLE SDInvoice (ID INTEGER PRIMARY KEY, IDPartner INTEGER, PartnerName TEXT, PartnerAddr TEXT, SourceDocNo TEXT,
  DocDate DATE, DocState TEXT NOT NULL DEFAULT '', TotalAmount DOUBLE, TotalAmountBase DOUBLE, TotalAmountRef DOUBLE,
  ExchangeRate DOUBLE DEFAULT 1, IDGRCurrency INTEGER, IDBRAccount INTEGER, IDGRProject INTEGER, IDGRDepartment INTEGER,
  IDDRStore INTEGER, IDWorker INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER,
  IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER,
  IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
-- Document headers; a bank document (VDBank) is a row with DocName 'VDBank'.
CREATE TABLE GDocument (ID INTEGER PRIMARY KEY, DocName TEXT NOT NULL, DocState TEXT NOT NULL DEFAULT 'N',
  IDPartner INTEGER, PartnerName TEXT, PartnerAddr TEXT, IDGRCurrency INTEGER, ExchangeRate DOUBLE,
  DocDate DATE, DealDate DATE, IsOutGo INTEGER NOT NULL DEFAULT 0, SourceDocNo TEXT, IDEREmployee INTEGER,
  IDSAFUser INTEGER, IDGRDocType INTEGER NOT NULL, IDGRDocSeries INTEGER NOT NULL, IDOwnerBAcc INTEGER,
  Total DOUBLE NOT NULL DEFAULT 0);
CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher INTEGER NOT NULL REFERENCES GDocument(ID),
  IDFactInvoice INTEGER, IDSourceDoc INTEGER, Explanation TEXT, DocAmount DOUBLE, Amount DOUBLE, ApproxDifference DOUBLE,
  RateDiffLoss DOUBLE, RateDiffProfit DOUBLE, IDGRCurrency INTEGER, IDGRCompany INTEGER, IDGRArticle INTEGER,
  IDBRAccount INTEGER, IDGRProject INTEGER, IDGRDepartment INTEGER, IDDRStore INTEGER, IDWorker INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER,
  IsOutgo INTEGER NOT NULL DEFAULT 0, RateDiffProfitRef DOUBLE DEFAULT 0, RateDiffLossRef DOUBLE DEFAULT 0);
CREATE TRIGGER GDocumentRate AFTER INSERT ON GDocument WHEN NEW.ExchangeRate IS NULL BEGIN
  UPDATE GDocument SET ExchangeRate = IFNULL((SELECT ExchangeRate FROM GRCurrency WHERE ID = NEW.IDGRCurrency), 1) WHERE ID = NEW.ID;
END;
-- What each invoice has been paid so far, from the voucher rows that name it: in its own currency (DocAmount),
-- in base currency (the row's amount with its approximate difference, at the document's rate) and in the
-- reference currency (option GRCurrency/RefCurrency, at its rate).
CREATE VIEW Q_Payment AS SELECT R.IDSourceDoc, SUM(R.DocAmount) AS Amount, SUM((R.Amount + IFNULL(R.ApproxDifference, 0)) * IFNULL(G.ExchangeRate, 1)) AS AmountBase,
  SUM((R.Amount + IFNULL(R.ApproxDifference, 0)) * IFNULL(G.ExchangeRate, 1)) / IFNULL((SELECT C.ExchangeRate FROM SAFSettings S JOIN GRCurrency C
  ON C.ID = S.Value WHERE S.Module = 'GRCurrency' AND S.Name = 'RefCurrency' ORDER BY S.IDSAFUser DESC LIMIT 1), 1) AS AmountRef
  FROM VDVoucherRow R JOIN GDocument G ON G.ID = R.IDVDVoucher GROUP BY R.IDSourceDoc;
