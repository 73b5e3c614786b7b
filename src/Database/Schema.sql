-- The bank's tables and views as the bot reads and writes them (T-SQL). Only the columns the
-- code names; TBLNasabah keeps No_ID first and MoPul_Transaksi keeps the order in which
-- INSERT_Transaksi gives its values.

CREATE TABLE TBLNasabah (
    No_ID NVARCHAR(20) NOT NULL PRIMARY KEY,
    Nama_Nasabah NVARCHAR(100) NULL,
    Alamat NVARCHAR(200) NULL,
    No_Identitas NVARCHAR(50) NULL,
    Telephone NVARCHAR(30) NULL,
    Sex NVARCHAR(10) NULL,
    TelegramID NVARCHAR(30) NULL
)
GO

CREATE TABLE TBS_Nasabah (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    No_ID NVARCHAR(20) NOT NULL,
    Jenis NVARCHAR(50) NULL,
    Suku_Bunga FLOAT NULL
)
GO

CREATE TABLE TBS_Transaksi (
    No_Trx NVARCHAR(30) NOT NULL,
    No_Rek NVARCHAR(20) NULL,
    Tgl_Trx DATETIME NULL,
    Kode_Trx NVARCHAR(10) NULL,
    Debet FLOAT NULL,
    Kredit FLOAT NULL,
    Saldo FLOAT NULL,
    Keterangan NVARCHAR(100) NULL,
    Jurnal_ID NVARCHAR(20) NULL,
    User_ID NVARCHAR(20) NULL,
    Kas_ID NVARCHAR(20) NULL
)
GO

-- The balance is what the account's transactions leave: credits less debits.
CREATE VIEW TBS_Nasabah_Q AS
SELECT TBS_Nasabah.No_Rek, TBS_Nasabah.No_ID, TBLNasabah.Nama_Nasabah, TBS_Nasabah.Jenis, TBS_Nasabah.Suku_Bunga,
    ISNULL((SELECT SUM(ISNULL(TBS_Transaksi.Kredit, 0) - ISNULL(TBS_Transaksi.Debet, 0)) FROM TBS_Transaksi
            WHERE TBS_Transaksi.No_Rek = TBS_Nasabah.No_Rek), 0) AS Saldo
FROM TBS_Nasabah INNER JOIN TBLNasabah ON TBLNasabah.No_ID = TBS_Nasabah.No_ID
GO

CREATE TABLE TBB_Nasabah_Q (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    No_ID NVARCHAR(20) NOT NULL,
    Nama NVARCHAR(100) NULL,
    Jenis NVARCHAR(50) NULL,
    Suku_Bunga FLOAT NULL,
    Tgl_Buka DATETIME NULL,
    JT DATETIME NULL,
    Premi FLOAT NULL,
    Saldo FLOAT NULL
)
GO

CREATE TABLE TBB_Transaksi (
    No_Trx NVARCHAR(30) NOT NULL,
    No_Rek NVARCHAR(20) NULL,
    Tgl_Trx DATETIME NULL,
    Kode_Trx NVARCHAR(10) NULL,
    Debet FLOAT NULL,
    Kredit FLOAT NULL,
    Saldo FLOAT NULL
)
GO

CREATE TABLE TBJ_Nasabah_Q (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    No_ID NVARCHAR(20) NOT NULL,
    Nama_Nasabah NVARCHAR(100) NULL,
    Suku_Bunga FLOAT NULL,
    Tgl_Simpan DATETIME NULL,
    JT DATETIME NULL,
    Sisa FLOAT NULL
)
GO

CREATE TABLE TBJ_Bunga_Auto (
    No_Trx NVARCHAR(30) NOT NULL,
    No_Rek NVARCHAR(20) NULL,
    Tgl_Trx DATETIME NULL,
    Jumlah FLOAT NULL,
    Pajak FLOAT NULL
)
GO

CREATE TABLE KRK_Nasabah_Q (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    No_ID NVARCHAR(20) NOT NULL,
    Nama NVARCHAR(100) NULL,
    [Limit] FLOAT NULL,
    Suku_Bunga FLOAT NULL,
    Bunga_Giro FLOAT NULL,
    Tgl_Buka DATETIME NULL,
    JT DATETIME NULL,
    Saldo FLOAT NULL,
    Aktif INT NULL
)
GO

CREATE TABLE KRK_Transaksi (
    No_Trx NVARCHAR(30) NOT NULL,
    No_Rek NVARCHAR(20) NULL,
    Tgl_Trx DATETIME NULL,
    Kode_Trx NVARCHAR(10) NULL,
    Debet FLOAT NULL,
    Kredit FLOAT NULL,
    Saldo FLOAT NULL
)
GO

CREATE TABLE Piutang_B_Nasabah_Q (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    No_ID NVARCHAR(20) NOT NULL,
    Nama_Nasabah NVARCHAR(100) NULL,
    Pinjaman FLOAT NULL,
    Bunga FLOAT NULL,
    Jenis NVARCHAR(20) NULL,
    Sisa FLOAT NULL
)
GO

CREATE TABLE Piutang_B_Header_Q (
    No_Trx NVARCHAR(30) NOT NULL,
    No_Rek NVARCHAR(20) NULL,
    Nama_Nasabah NVARCHAR(100) NULL,
    No_Angsuran INT NULL,
    Tgl_Bayar DATETIME NULL,
    Pokok FLOAT NULL,
    Bunga FLOAT NULL,
    Denda FLOAT NULL,
    Jumlah FLOAT NULL
)
GO

CREATE TABLE PIUTANG_B_Tunggakan_Bln_2 (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    Nama_Nasabah NVARCHAR(100) NULL,
    Pinjaman FLOAT NULL,
    Bunga FLOAT NULL,
    Jenis NVARCHAR(20) NULL,
    Sisa FLOAT NULL,
    Bulan INT NULL,
    Pokok_Rp FLOAT NULL,
    Bunga_Rp FLOAT NULL,
    Denda FLOAT NULL,
    Jumlah FLOAT NULL,
    Hari INT NULL
)
GO

CREATE TABLE Piutang_B_Kurang_Sum (
    No_Rek NVARCHAR(20) NOT NULL PRIMARY KEY,
    Jumlah FLOAT NULL
)
GO

CREATE TABLE MoPulPriceList (
    Kode NVARCHAR(30) NOT NULL PRIMARY KEY,
    Nominal NVARCHAR(20) NULL,
    Harga FLOAT NULL,
    HPP FLOAT NULL,
    Operator NVARCHAR(30) NULL
)
GO

-- One order a row while it is open (Status 0); Tanggal is kept as text.
CREATE TABLE Telegram_Prepaid (
    Tanggal NVARCHAR(30) NULL,
    UID NVARCHAR(30) NULL,
    PulsaOP NVARCHAR(30) NULL,
    Nominal NVARCHAR(20) NULL,
    IDPEL NVARCHAR(30) NULL,
    Harga FLOAT NULL,
    TBS_Rek NVARCHAR(20) NULL,
    HPP FLOAT NULL,
    SaldoTBS FLOAT NULL,
    Kode NVARCHAR(30) NULL,
    Status INT NULL,
    Steps NVARCHAR(30) NULL
)
GO

CREATE TABLE MoPulPrepaid (
    Ref_ID NVARCHAR(50) NOT NULL,
    Tujuan NVARCHAR(30) NULL,
    Code NVARCHAR(30) NULL,
    Status NVARCHAR(10) NULL,
    Message NVARCHAR(200) NULL,
    SN NVARCHAR(200) NULL,
    Balance NVARCHAR(30) NULL,
    tr_id NVARCHAR(30) NULL,
    Tgl_Trx DATETIME NULL,
    Pay_Tipe NVARCHAR(20) NULL
)
GO

CREATE TABLE MoPul_Transaksi (
    No_Trx NVARCHAR(30) NULL,
    Tgl DATETIME NULL,
    Tipe NVARCHAR(20) NULL,
    Kode NVARCHAR(30) NULL,
    HPP FLOAT NULL,
    Harga FLOAT NULL,
    Laba FLOAT NULL,
    CaraBayar NVARCHAR(20) NULL,
    TBS_Rek NVARCHAR(20) NULL,
    TBS_Trx NVARCHAR(30) NULL
)
GO
