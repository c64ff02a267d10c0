-- OblaNia's database: the tables and views that the program's SQL names, in SQL Server's
-- dialect. Run it with sqlcmd on a new database; stubs/SqlServer loads it into its own.

CREATE TABLE Jenis (
    Jenis INT NOT NULL PRIMARY KEY,
    NamaJenis VARCHAR(50) NOT NULL
)
GO
CREATE TABLE JualHead (
    NoFaktur VARCHAR(20) NOT NULL PRIMARY KEY,
    TglFaktur DATETIME NOT NULL,            -- the day only
    Disc_Akhir DECIMAL(18, 2) NOT NULL DEFAULT 0
)
GO
CREATE TABLE JualDetail (
    NoFaktur VARCHAR(20) NOT NULL,
    TglFak DATETIME NOT NULL,               -- with its time of day
    Jenis INT NOT NULL,                     -- 1000: services (Jasa)
    SubTotal DECIMAL(18, 2) NOT NULL,
    SubDiscount DECIMAL(18, 2) NOT NULL DEFAULT 0,
    SubHPP DECIMAL(18, 2) NOT NULL DEFAULT 0
)
GO
CREATE TABLE ReturJual (
    Tanggal DATETIME NOT NULL,              -- the day only
    SubHarga DECIMAL(18, 2) NOT NULL,
    SubHPP DECIMAL(18, 2) NOT NULL
)
GO
CREATE VIEW Jual_Detail_Sumaries AS
SELECT d.NoFaktur, d.TglFak, d.Jenis, j.NamaJenis, d.SubTotal, d.SubDiscount, d.SubHPP
FROM JualDetail d JOIN Jenis j ON j.Jenis = d.Jenis
GO
CREATE VIEW Jual_Head_Detail AS
SELECT d.NoFaktur, h.TglFaktur, d.TglFak, d.Jenis, d.SubTotal, d.SubDiscount, d.SubHPP
FROM JualHead h JOIN JualDetail d ON d.NoFaktur = h.NoFaktur
GO
CREATE TABLE Jurnal_Kasir (
    No_Trx VARCHAR(20) NOT NULL,
    Tgl_Trx DATETIME NOT NULL,              -- the day only
    Keterangan VARCHAR(100) NOT NULL,
    Nominal DECIMAL(18, 2) NOT NULL,
    UserID VARCHAR(20) NOT NULL
)
GO
CREATE TABLE Jurnal_Head (
    No_Trx VARCHAR(20) NOT NULL PRIMARY KEY,
    Tanggal DATETIME NOT NULL,
    Jenis_Trx VARCHAR(10) NOT NULL,
    Nominal DECIMAL(18, 2) NOT NULL
)
GO
CREATE TABLE Jurnal_Detail (
    No_Trx VARCHAR(20) NOT NULL,
    Tanggal DATETIME NOT NULL,
    Idx INT NOT NULL,
    KodeAkun VARCHAR(20) NOT NULL,
    NamaAkun VARCHAR(50) NOT NULL,
    Debet DECIMAL(18, 2) NOT NULL,
    Kredit DECIMAL(18, 2) NOT NULL,
    Keterangan VARCHAR(100) NOT NULL,
    Posted INT NOT NULL
)
GO
CREATE TABLE Telegram_Registered (
    Chat_ID VARCHAR(50) NOT NULL,
    Msg VARCHAR(4000) NOT NULL              -- what the user sent to register
)
GO
CREATE TABLE Telegram_queue (
    Tanggal DATETIME NOT NULL,
    SenderUID VARCHAR(50) NOT NULL,
    Message VARCHAR(4000) NOT NULL,
    RKM VARCHAR(50) NOT NULL                -- the keyboard: RKM_Default, RKM_YesNo, IRKM_...
)
GO
CREATE TABLE Telegram_Inbox (
    SenderUID VARCHAR(50) NOT NULL,
    Message VARCHAR(4000) NOT NULL,
    NoTrx VARCHAR(50) NOT NULL,
    Tipe VARCHAR(50) NOT NULL
)
GO
