-- SynchroServer's tables in their plainest form, as the program's SQL uses them. The start script
-- (stubs/standin.sh) applies this to the PostgreSQL database behind the SQL Server stand-in.

-- One row a station: ＤＢ情報取得 counts them.
CREATE TABLE 投票区情報 (
    投票区コード int PRIMARY KEY
);

-- ID 'WKU00' CodeI 17 DataI 1: the ZIP password in DataS. ID 'SHR00' DataI 1: station CodeS confirmed.
CREATE TABLE 汎用マスタ (
    ID varchar(10) NOT NULL,
    設定端末 varchar(50),
    CodeI int,
    CodeS varchar(50),
    DataI int,
    DataS varchar(255),
    DataD timestamp(3),
    UpdateTime timestamp(3),
    UpdateUser varchar(50)
);

CREATE TABLE 選挙情報 (
    執行日 timestamp(3) NOT NULL
);

-- c_id '00' c_key '02': the number of digits of a station code in c_ad.
CREATE TABLE SENCOM (
    c_id varchar(10) NOT NULL,
    c_key varchar(10) NOT NULL,
    c_ad varchar(50)
);

-- Columns in the order of db投票情報更新's INSERT list.
CREATE TABLE 投票情報 (
    個人番号 int NOT NULL,
    名簿区分 varchar(10) NOT NULL,
    執行日 timestamp(3) NOT NULL,
    選挙ID int NOT NULL,
    処理ID int NOT NULL,
    取消日時 timestamp(3),
    受付区分 varchar(10),
    投票状態 int,
    投票事由 varchar(100),
    名簿対照処理日時 timestamp(3),
    名簿対照処理端末 varchar(50),
    投票日 timestamp(3),
    投票方法 varchar(10),
    投票結果 varchar(10),
    投票場所 varchar(50),
    投票処理日時 timestamp(3),
    投票処理端末 varchar(50),
    不在請求日 timestamp(3),
    不在請求方法 varchar(10),
    不在請求者区分 varchar(10),
    不在交付日 timestamp(3),
    不在交付方法 varchar(10),
    不在交付場所 varchar(50),
    不在交付処理日時 timestamp(3),
    不在交付処理端末 varchar(50),
    不在受理日 timestamp(3),
    不在受理方法 varchar(10),
    不在受理結果 varchar(10),
    不在受理場所 varchar(50),
    不在受理処理日時 timestamp(3),
    不在受理処理端末 varchar(50),
    不在証明書発行 varchar(10),
    投票立会人１ varchar(50),
    投票立会人２ varchar(50),
    代理事由 varchar(100),
    代理補助者氏名１ varchar(50),
    代理補助者氏名２ varchar(50),
    返票事由 varchar(100),
    返票受付日 timestamp(3),
    返票受付場所 varchar(50),
    返票受付処理日時 timestamp(3),
    返票受付処理端末 varchar(50),
    拒否理由 varchar(100),
    不在施設番号 varchar(20),
    不在交付一括処理ID varchar(20),
    不在受理一括処理ID varchar(20),
    不在返票一括処理ID varchar(20),
    カウンタ varchar(20),
    滞在地転送先郵便番号 varchar(10),
    滞在地転送先住所１ varchar(100),
    滞在地転送先住所２ varchar(100),
    UpdateTime timestamp(3),
    UpdateUser varchar(50),
    送信日時 timestamp(3),
    変更日時 timestamp(3),
    発表日時 timestamp(3),
    発表送信日時 timestamp(3),
    バーコード varchar(50),
    PRIMARY KEY (個人番号, 名簿区分, 執行日, 選挙ID, 処理ID)
);
