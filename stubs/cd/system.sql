-- CD's system data for the stand-in printers. The service adds and seeds the tables it lacks
-- (oidclasses, oids, counterclasses, brands) after the download.
CREATE TABLE articles (id INTEGER PRIMARY KEY NOT NULL, name TEXT NOT NULL, brand_id INTEGER NOT NULL);
CREATE TABLE machine_counterclasses (id INTEGER PRIMARY KEY NOT NULL, machine_id INTEGER NOT NULL, counterclass_id INTEGER NOT NULL);
CREATE TABLE machines (id INTEGER PRIMARY KEY NOT NULL, serialnumber TEXT NOT NULL, article_id INTEGER NOT NULL, client_id INTEGER NOT NULL, location_id INTEGER NOT NULL, area_id INTEGER NOT NULL, ip TEXT NOT NULL, ipmask TEXT NOT NULL, gateway TEXT NOT NULL, status TINYINT NOT NULL, fecha_mod DATETIME NOT NULL, usuario_mod TEXT NOT NULL);
CREATE TABLE consultas (id INTEGER PRIMARY KEY NOT NULL, article_id INTEGER NOT NULL, duplex TINYINT NOT NULL, oid_id INTEGER NOT NULL, factor INTEGER NOT NULL, counterclass_id INTEGER NOT NULL);
CREATE TABLE clients (id INTEGER PRIMARY KEY NOT NULL, econgroup_id INTEGER NOT NULL, name TEXT NOT NULL, razonsocial TEXT NOT NULL, cuit TEXT NOT NULL, status TINYINT NOT NULL, date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL);
INSERT INTO articles VALUES (1, 'CX725', 1);
INSERT INTO clients VALUES (1, 1, 'Cliente', 'Cliente SA', '30-00000000-1', 1, '2026-01-01', 'cd');
INSERT INTO clients VALUES (2, 2, 'Otro', 'Otro SA', '30-00000000-2', 1, '2026-01-01', 'cd');
INSERT INTO machines VALUES (1, 'LXK_0001', 1, 1, 0, 0, '127.0.0.2', '255.0.0.0', '127.0.0.1', 1, '2026-01-01', 'cd');
INSERT INTO machines VALUES (2, 'HP_0002', 0, 2, 0, 0, '127.0.0.3', '255.0.0.0', '127.0.0.1', 1, '2026-01-01', 'cd');
INSERT INTO machine_counterclasses VALUES (1, 1, 10);
INSERT INTO machine_counterclasses VALUES (2, 1, 20);
-- class 10: Lexmark total (oid 23) + PWG total (oid 21) x 2; class 20: Lexmark colour (oid 22) x 3
INSERT INTO consultas VALUES (1, 1, 1, 23, 1, 10);
INSERT INTO consultas VALUES (2, 1, 1, 21, 2, 10);
INSERT INTO consultas VALUES (3, 1, 1, 22, 3, 20);
