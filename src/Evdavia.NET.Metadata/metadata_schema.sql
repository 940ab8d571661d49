-- Report metadata (SVD) database as a SQLite file: sqlite3 metadata.db < metadata_schema.sql
-- Flags are INTEGER 0 (false) or -1 (true).
-- Report folders; group_detail.member_type 1 makes member_id a report's id.
CREATE TABLE groups (id INTEGER PRIMARY KEY, name TEXT);
CREATE TABLE group_detail (group_id INTEGER NOT NULL, member_id INTEGER NOT NULL, member_type INTEGER NOT NULL);
CREATE TABLE report (id INTEGER PRIMARY KEY, name TEXT, is_union INTEGER NOT NULL DEFAULT 0);
-- format names the database: Access, SQL Server, MySQL, Oracle, PostgreSQL, SQLite ...
CREATE TABLE connection_type (id INTEGER PRIMARY KEY, format TEXT);
CREATE TABLE connection_info (id INTEGER PRIMARY KEY, connection_type_id INTEGER NOT NULL, server TEXT, [catalog] TEXT,
  uid TEXT, pwd TEXT);
-- is_join: 0 table, 1 join, 2 view, 3 graphical join, 5 SQL query. A graphical join's source has one line
-- (CRLF between lines) per join: fields parted by :<:>:, 1 source table, 2 its column, 3 joined table,
-- 4 its column, 7 join type (1 INNER, 2 LEFT, 3 FULL OUTER).
CREATE TABLE container (id INTEGER PRIMARY KEY, name TEXT, source TEXT, is_join INTEGER NOT NULL DEFAULT 0,
  connection_info_id INTEGER NOT NULL);
-- is_raw_field 2 marks an Excel expression; adType is the ADO data type of the value.
CREATE TABLE expression (id INTEGER PRIMARY KEY, name TEXT, source TEXT, is_raw_field INTEGER NOT NULL DEFAULT 0,
  adType INTEGER NOT NULL DEFAULT 200, container_id INTEGER NOT NULL);
-- report_entity_type_id: 1 base container (entity_id = container.id); 2 column, 3 WHERE filter, 4 parameter,
-- 7 HAVING filter (entity_id = expression.id). filt_type 1 makes comparator an expression's id.
-- aggregator: 1 MAX, 2 MIN, 3 SUM, 4 AVG, 5 COUNT.
CREATE TABLE report_entity (id INTEGER PRIMARY KEY, name TEXT, report_id INTEGER NOT NULL,
  report_entity_type_id INTEGER NOT NULL, entity_id INTEGER NOT NULL, sequence_id INTEGER NOT NULL DEFAULT 0,
  operator_id INTEGER NOT NULL DEFAULT 0, comparator TEXT, filt_type INTEGER NOT NULL DEFAULT 0,
  aggregator INTEGER NOT NULL DEFAULT 0, boolean_or_filter INTEGER NOT NULL DEFAULT 0,
  pre_logic_breaker INTEGER NOT NULL DEFAULT 0, suf_logic_breaker INTEGER NOT NULL DEFAULT 0);
