-- A small report for the example: cat metadata_schema.sql sample.sql | sqlite3 metadata.db
insert into connection_type values (1, 'SQL Server');
insert into connection_info (id, connection_type_id, server, [catalog]) values (1, 1, 'localhost', 'Sales');
insert into container values (10, 'Orders', 'Orders', 0, 1);
insert into expression values (100, 'Customer', '[Orders].[Customer]', 1, 200, 10), (101, 'Amount', '[Orders].[Amount]', 1, 5, 10);
insert into report values (1, 'Orders by customer', 0);
insert into groups values (5, 'Sales reports');
insert into group_detail values (5, 1, 1);
insert into report_entity (id, report_id, report_entity_type_id, entity_id, sequence_id, operator_id, comparator) values
  (1, 1, 1, 10, 0, 0, null), (2, 1, 2, 100, 1, 0, null), (3, 1, 2, 101, 2, 0, null), (4, 1, 3, 100, 1, 1, 'ACME');
