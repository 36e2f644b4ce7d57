-- Data for a run of the program against the SQL Server stand-in (stubs/start.sh): twelve stations,
-- the ZIP password, today as the election day and four-digit station codes.
INSERT INTO 投票区情報 SELECT generate_series(1, 12);
INSERT INTO 汎用マスタ (ID, CodeI, DataI, DataS) VALUES ('WKU00', 17, 1, 'zip-password');
INSERT INTO 選挙情報 VALUES (CURRENT_DATE);
INSERT INTO SENCOM VALUES ('00', '02', '4');
