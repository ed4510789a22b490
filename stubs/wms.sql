-- STAND-IN for the WMS database on SQL Server, which cannot be had here: the tables and the
-- procedures (as PostgreSQL functions) that ADServerNET calls, under the names and columns it
-- uses, reached through the TDS stand-in (TdsServer.vb). Loaded once by stubs/up.sh.

CREATE TABLE system_config (cfg_code text PRIMARY KEY, cfg_value text);
CREATE TABLE interface_query (row_id serial PRIMARY KEY, file_prefix text, export_code text, client text,
    select_criteria1 text, select_criteria2 text, select_criteria3 text);
-- Archived requests, with the user who archived them and when.
CREATE TABLE interface_query_done (LIKE interface_query, archived_by text, archived_at timestamp DEFAULT now());
CREATE TABLE client_parameter (client text, customer text DEFAULT '', reference text, param_code text, param_value text);
CREATE TABLE user_profile (userid text PRIMARY KEY, warehouse text);
CREATE TABLE report_procedure (type text, ref_code text, ref_name text);
CREATE TABLE document_seq (warehouse text, doc_type text, order_type text, last_seq integer,
    PRIMARY KEY (warehouse, doc_type, order_type));

-- The oldest queued request.
CREATE FUNCTION interface_query_get() RETURNS SETOF interface_query LANGUAGE sql AS
    'SELECT * FROM interface_query ORDER BY row_id LIMIT 1';

-- Moves the request out of the queue into the archive.
CREATE FUNCTION interface_query_archive(request integer, userid text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO interface_query_done SELECT q.*, userid FROM interface_query q WHERE q.row_id = request;
    DELETE FROM interface_query q WHERE q.row_id = request;
$$;

CREATE FUNCTION client_parameter_tbl_get(client text, customer text, reference text, param_code text)
RETURNS TABLE (param_value text) LANGUAGE sql AS $$
    SELECT p.param_value FROM client_parameter p
    WHERE p.client = client_parameter_tbl_get.client AND p.customer = client_parameter_tbl_get.customer
      AND p.reference = client_parameter_tbl_get.reference AND p.param_code = client_parameter_tbl_get.param_code;
$$;

-- Counts up per warehouse, document type and order type, starting at 1.
CREATE FUNCTION get_next_seq(warehouse text, doc_type text, maker text, order_type text)
RETURNS TABLE (next_seq text) LANGUAGE sql AS $$
    INSERT INTO document_seq AS s
    VALUES (get_next_seq.warehouse, get_next_seq.doc_type, get_next_seq.order_type, 1)
    ON CONFLICT (warehouse, doc_type, order_type) DO UPDATE SET last_seq = s.last_seq + 1
    RETURNING s.last_seq::text;
$$;

CREATE FUNCTION get_user_profile(userid text) RETURNS TABLE (warehouse text) LANGUAGE sql AS $$
    SELECT u.warehouse FROM user_profile u WHERE u.userid = get_user_profile.userid;
$$;

CREATE FUNCTION get_report_procedure(type text, ref_code text) RETURNS TABLE (ref_name text) LANGUAGE sql AS $$
    SELECT r.ref_name FROM report_procedure r
    WHERE r.type = get_report_procedure.type AND r.ref_code = get_report_procedure.ref_code;
$$;

CREATE FUNCTION get_system_config(code text) RETURNS TABLE (cfg_value text) LANGUAGE sql AS $$
    SELECT c.cfg_value FROM system_config c WHERE c.cfg_code = code;
$$;

-- Seconds between cycles, and the mail settings that point at aiosmtpd on this machine.
INSERT INTO system_config VALUES
    ('INTERVAL_Download', '300'), ('VMI_DEST_EMAIL', ''),
    ('EMAIL_SMTP_SERVER', 'localhost'), ('EMAIL_SMTP_PORT', '8025'),
    ('SMTP_LOGIN_ID', ''), ('SMTP_LOGIN_PW', ''),
    ('EMAIL_SENDER_NAME', 'WMS Interface'), ('EMAIL_SENDER_EMAILADDRESS', 'wms@localhost');
INSERT INTO user_profile VALUES ('AUTO_UPLOAD', 'WH01');

-- An example client whose receipts export through export_receipt, and one queued request.
CREATE TABLE receipt (client text, receipt_no text, sku text, qty integer);
INSERT INTO receipt VALUES ('DEMO', 'R001', 'SKU-1', 10), ('DEMO', 'R001', 'SKU-2', 4);
CREATE FUNCTION export_receipt(file_name text, client text, criteria1 text, criteria2 text DEFAULT NULL, criteria3 text DEFAULT NULL)
RETURNS TABLE (receipt_no text, sku text, qty integer) LANGUAGE sql AS $$
    SELECT r.receipt_no, r.sku, r.qty FROM receipt r
    WHERE r.client = export_receipt.client AND r.receipt_no = criteria1 ORDER BY r.sku;
$$;
INSERT INTO client_parameter (client, reference, param_code, param_value) VALUES
    ('DEMO', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_IN', 'export_receipt'),
    ('DEMO', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'demo@localhost');
INSERT INTO interface_query (file_prefix, export_code, client, select_criteria1) VALUES ('RCV', 'EXPORT RECEIPT', 'DEMO', 'R001');
