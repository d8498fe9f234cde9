-- Sample data: one company, one party and invoice 1 with three lines stored out of slno order.
INSERT INTO tblcompanyMaster VALUES ('32AAACR1234A1Z5', 'Sample Traders', '12 Main St' || char(13) || char(10) || 'Kochi', 'Kochi', '682 001', 'Kerala - 32', ' ', 'sales@example.com');
INSERT INTO tblLedger VALUES (7, '4 Park Rd' || char(13) || char(10) || 'Ernakulam', 'Ernakulam', '682016', '32', '9876543210', 'buyer@example.com');
INSERT INTO TBLSALES VALUES (1, 'S-101', '2023-04-05', '32AAECB5678B1Z2', 'Buyer Stores', '32', 7, 1234.5, 0, 111.1, 1.5, 12.35, 100, 0.45, 1470);
INSERT INTO tblhsncode VALUES (1, '1006'), (2, '0902');
INSERT INTO tblitemmaster VALUES (1, 'Rice', 1), (2, 'Tea', 2), (3, '', 2);
INSERT INTO tblsalesitem VALUES (1, 2, 2, 3, 'KGS', 100, 0, 300, 0, 300, 5, 0, 7.5, 7.5, 0, 0, 1, 3, 318);
INSERT INTO tblsalesitem VALUES (1, 1, 1, 10, 'NOS-Numbers', 95, 1, 900, 100, 950, 18, 0, 81, 81, 0, 0, 1, 9, 1071);
INSERT INTO tblsalesitem VALUES (1, 3, 3, 1, 'NOS', 10, 0, 10, 0, 10, 5, 0, 0.25, 0.25, 0, 0, 0, 0, 10.5);
