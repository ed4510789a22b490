-- The export cycle test: a queue of eight requests, their clients, and test export procedures.
DELETE FROM interface_query;
DELETE FROM interface_query_done;
DELETE FROM client_parameter;
DELETE FROM report_procedure;
UPDATE system_config SET cfg_value = '300' WHERE cfg_code = 'INTERVAL_Download';
DROP TABLE IF EXISTS test_row, test_consol;
CREATE TABLE test_row (batch text, a text, b text);
CREATE TABLE test_consol (client text, criteria text);
INSERT INTO test_row VALUES ('B1', 'A"1', 'B'), ('B1', 'Z', NULL);

CREATE OR REPLACE FUNCTION test_export(file_name text, client text, criteria1 text, criteria2 text DEFAULT NULL, criteria3 text DEFAULT NULL)
RETURNS TABLE (a text, b text, c text) LANGUAGE sql AS $$
    SELECT r.a, r.b, coalesce(criteria2, '') FROM test_row r WHERE r.batch = criteria1 ORDER BY r.a;
$$;
CREATE OR REPLACE FUNCTION test_single(file_name text, client text, criteria1 text)
RETURNS TABLE (a text) LANGUAGE sql AS $$
    SELECT r.a FROM test_row r WHERE r.batch = criteria1 ORDER BY r.a;
$$;
CREATE OR REPLACE FUNCTION test_consol(file_name text, client text, criteria1 text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO test_consol VALUES (client, criteria1);
$$;
CREATE OR REPLACE FUNCTION test_fail(file_name text, client text, criteria1 text)
RETURNS TABLE (a text) LANGUAGE plpgsql AS $$
BEGIN
    RAISE EXCEPTION 'export failed';
END
$$;

INSERT INTO client_parameter (client, reference, param_code, param_value) VALUES
    ('C1', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_IN', 'test_export'),
    ('C1', 'CLIENT_INTERFACE', 'SEPARATOR_EXPORT', ';'),
    ('C1', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'c1@localhost;ops@localhost'),
    ('C2', 'CLIENT_INTERFACE', 'CUSTOM_EXPORT', 'test_export'),
    ('C2', 'CLIENT_INTERFACE', 'EXPORT_FILE_EXT', 'TXT'),
    ('C2', 'CLIENT_INTERFACE', 'FTP_EXPORT', '/tmp/adservernet-tests/ftp'),
    ('C3', 'CLIENT_INTERFACE', 'EXPORT_FILE_EXT', 'TAB'),
    ('C4', 'CLIENT_INTERFACE', 'EXPORT_SO_PROCEDURE', 'test_single'),
    ('C5', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_LOAD', 'test_export'),
    ('C5', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'c5@localhost'),
    ('C6', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_MOVE', 'test_consol'),
    ('C6', 'CLIENT_INTERFACE', 'INTERFACE_EXPORT_METHOD', 'consol'),
    ('C6', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'c6@localhost'),
    ('C8', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_OUT', 'test_fail'),
    ('C8', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'c8@localhost');
INSERT INTO report_procedure VALUES ('PROCEDURE', 'REPORT_ONLY', 'test_export');

INSERT INTO interface_query (file_prefix, export_code, client, select_criteria1, select_criteria2) VALUES
    ('RCV', 'EXPORT RECEIPT', 'C1', 'B1', 'X'),
    ('TXT', 'CUSTOM_EXPORT', 'C2', 'B1', NULL),
    ('TAB', 'REPORT_ONLY', 'C3', 'B1', NULL),
    ('ONE', 'EXPORT_SALESORDER', 'C4', 'B1', NULL),
    ('NONE', 'EXPORT DESPATCH', 'C5', 'EMPTY', NULL),
    ('CNS', 'EXPORT TRX MOVEMENT', 'C6', 'B1', NULL),
    ('NOP', 'NO_SUCH_EXPORT', 'C7', 'B1', NULL),
    ('BAD', 'EXPORT SALESORDER PICK', 'C8', 'B1', NULL);
