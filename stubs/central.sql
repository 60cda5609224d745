-- Stand-in for the central office's system data, served by the FTP stand-in as System.db:
-- the fleet tables, with printer A (stubs/printerA.conf) registered. The service creates
-- the remaining tables and their seeded rows (oids, oidclasses, ...) itself.
CREATE TABLE econgroups (id INTEGER PRIMARY KEY NOT NULL, name TEXT NOT NULL,status TINYINT NOT NULL, date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL);
CREATE TABLE clients (id INTEGER PRIMARY KEY NOT NULL, econgroup_id INTEGER NOT NULL, name TEXT NOT NULL,razonsocial TEXT NOT NULL, cuit TEXT NOT NULL, status TINYINT NOT NULL,date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL);
CREATE TABLE articles (id INTEGER PRIMARY KEY NOT NULL, name TEXT NOT NULL, brand_id INTEGER NOT NULL);
CREATE TABLE machines (id INTEGER PRIMARY KEY NOT NULL, serialnumber TEXT NOT NULL, article_id INTEGER NOT NULL, client_id INTEGER NOT NULL, location_id INTEGER NOT NULL, area_id INTEGER NOT NULL, ip TEXT NOT NULL, ipmask TEXT NOT NULL, gateway TEXT NOT NULL, status TINYINT NOT NULL, fecha_mod DATETIME NOT NULL, usuario_mod TEXT NOT NULL);
CREATE TABLE machine_counterclasses (id INTEGER PRIMARY KEY NOT NULL, machine_id INTEGER NOT NULL, counterclass_id INTEGER NOT NULL);
CREATE TABLE consultas (id INTEGER PRIMARY KEY NOT NULL, article_id INTEGER NOT NULL, duplex TINYINT NOT NULL, oid_id INTEGER NOT NULL, factor INTEGER NOT NULL, counterclass_id INTEGER NOT NULL);
INSERT INTO econgroups VALUES (1,'Grupo Demo',1,'2026-01-01','central');
INSERT INTO clients VALUES (1,1,'Cliente Demo','Cliente Demo SA','30-00000000-0',1,'2026-01-01','central');
INSERT INTO articles VALUES (1,'Lexmark CX725',1);
INSERT INTO machines VALUES (1,'LXA0001',1,1,1,1,'127.0.0.2','255.0.0.0','127.0.0.1',1,'2026-01-01','central');
-- Mono (10) = total - color; Color (20) = color.
INSERT INTO machine_counterclasses VALUES (1,1,10),(2,1,20);
INSERT INTO consultas VALUES (1,1,1,23,1,10),(2,1,1,22,-1,10),(3,1,1,22,1,20),(4,1,1,74,1,50),(5,1,1,82,1,50);
