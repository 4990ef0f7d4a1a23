-- A small database for the host stand-in (stubs/SAFHost) and the example host: a type is a table,
-- SAFDICT gives its link fields (16384 N:1, 8194 a document's rows, 8193 a report's rows).
CREATE TABLE SAFDICT (SAFTYPE TEXT, FIELD TEXT, LINKATTR INTEGER);
CREATE TABLE SAFNAMES (NAME TEXT, LANGUAGE INTEGER, TEXT TEXT);
CREATE TABLE SAFUSEROPTION (USERID INTEGER, CATEGORY TEXT, NAME TEXT, VALUE TEXT);
CREATE TABLE SAFMOPTION (ID INTEGER PRIMARY KEY, CATEGORY TEXT, NAME TEXT, OPTVALUE TEXT, SAFINDEX TEXT);

CREATE TABLE GRCompanyCat (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT);
CREATE TABLE GRCompanyCatRel (ID INTEGER PRIMARY KEY, GRCompanyCat INTEGER, GRCompany INTEGER);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, GRCompanyCat INTEGER, CreditLimit MONEY, Created DATE);
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, Price MONEY);
CREATE TABLE SDINVOICE (ID INTEGER PRIMARY KEY, DocNo TEXT, DocDate DATE, GRCompany INTEGER, Comment TEXT);
CREATE TABLE SDINVOICEROW (ID INTEGER PRIMARY KEY, SDINVOICE INTEGER, GRArticle INTEGER, Quantity INTEGER, Amount MONEY);
CREATE TABLE BRAccount (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT);
CREATE TABLE BPBooking (ID INTEGER PRIMARY KEY, Name TEXT, IDBQLIST INTEGER);
CREATE TABLE BBookingRow (ID INTEGER PRIMARY KEY, BPBooking INTEGER, BRAccount INTEGER, DocDate DATE, AmountBase MONEY);
CREATE TABLE BQListRow (ID INTEGER PRIMARY KEY, BBookingRow INTEGER, Field TEXT, Condition TEXT, Argument TEXT);
CREATE TABLE bqlistview (ID INTEGER PRIMARY KEY, IDBQLIST INTEGER, Field TEXT, IsGrouping INTEGER);
CREATE TABLE WDocumentRow (ID INTEGER PRIMARY KEY, DOCNAME TEXT);

INSERT INTO SAFDICT VALUES
 ('GRCompany', 'GRCompanyCat', 16384),
 ('GRCompanyCat', 'GRCompanyCatRel', 8194),
 ('GRCompanyCatRel', 'GRCompany', 16384),
 ('SDINVOICE', 'GRCompany', 16384),
 ('SDINVOICE', 'SDINVOICEROW', 8194),
 ('SDINVOICEROW', 'GRArticle', 16384),
 ('BPBooking', 'BBookingRow', 8193),
 ('BBookingRow', 'BRAccount', 16384),
 ('BBookingRow', 'BQListRow', 8193);

INSERT INTO SAFNAMES VALUES
 ('GRCompany', 3, 'Companies'), ('GRCompany', 4, 'Firmad'),
 ('GRCompanyCat', 3, 'Company category'), ('GRCompanyCat', 4, 'Firma kategooria'),
 ('SDINVOICE', 3, 'Sales invoice'), ('SDINVOICE', 4, 'Müügiarve'),
 ('SDINVOICEROW', 3, 'Invoice rows'), ('SDINVOICEROW', 4, 'Arve read'),
 ('BPBooking', 3, 'Bookings'), ('BPBooking', 4, 'Kanded'),
 ('Name', 3, 'Name'), ('Name', 4, 'Nimi'),
 ('Code', 3, 'Code'), ('Code', 4, 'Kood'),
 ('Amount', 3, 'Amount'), ('Amount', 4, 'Summa'),
 ('DocDate', 3, 'Date'), ('DocDate', 4, 'Kuupäev');

INSERT INTO GRCompanyCat VALUES (1, 'C', 'Customers'), (2, 'S', 'Suppliers');
INSERT INTO GRCompany VALUES
 (1, 'ACME', 'Acme "Tools" Ltd', 1, 15000.5, '2020-03-15'),
 (2, 'BALT', 'Baltic Trade', 2, 2500, '2021-11-02'),
 (3, 'NORD', 'Nordic Supply', 1, 0.125, '2019-06-30');
INSERT INTO GRCompanyCatRel VALUES (1, 1, 1), (2, 1, 3), (3, 2, 2);
INSERT INTO GRArticle VALUES (1, 'A100', 'Hammer', 12.5), (2, 'A200', 'Saw', 30.25);
INSERT INTO SDINVOICE VALUES
 (1, 'INV-1', '2026-01-10', 1, 'First'),
 (2, 'INV-2', '2026-02-20', 2, 'Second');
INSERT INTO SDINVOICEROW VALUES
 (1, 1, 1, 2, 25.5),
 (2, 1, 2, 1, 30.25),
 (3, 1, 1, 4, 50.5),
 (4, 2, 2, 3, 90.75);
INSERT INTO BRAccount VALUES (1, '1000', 'Cash'), (2, '2000', 'Bank'), (3, '3000', 'Sales');
INSERT INTO BPBooking VALUES (1, 'Bookings 2026', 1);
INSERT INTO BBookingRow VALUES
 (1, 1, 1, '2026-01-10', 1200.5),
 (2, 1, 2, '2026-01-12', 300.25),
 (3, 1, 3, '2026-02-01', 99.99);
INSERT INTO BQListRow VALUES (1, 1, 'BRAccount', 'IN', '1,2'), (2, 2, 'BRAccount', '=', '2'), (3, 3, 'BRAccount', 'IN', '3,1');
INSERT INTO bqlistview VALUES (1, 1, 'BRAccount.Code', 1), (2, 1, 'DocDate', 0);
INSERT INTO WDocumentRow VALUES (1, 'PAYROLL'), (2, 'HOLIDAY');

INSERT INTO SAFMOPTION VALUES (1, 'ExpTmpl.GRCompany', 'SAF Company list', '[Fields]
Count=2
F1=Code
F2=Name
[F1]
Name=Code
Value=Code
Format=
[F2]
Name=Name
Value=Name
Format=
[General]
Table=GRCompany
Filter=
Separator=;
QMarks="
HeaderRows=0
CreateHeaderLine=1
CreateHeaderLineV=0
', 'SAF001');
