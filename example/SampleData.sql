-- Sample rows for the example: the company, a user, a store, a client, two goods, sale 12 with
-- two lines, and invoice 0000000012 of that sale. Load after src/Data/Schema.sql.
INSERT INTO registration (ID, Company, MOL, Bulstat, TaxNo, City, Address, Phone, Email, BankName, BankAcct, IsDefault)
    VALUES (1, 'Telbebex Ltd', 'Ivan Petrov', '200000001', 'BG200000001', 'Sofia', '1 Vitosha Blvd', '+359 2 000 0000', 'office@telbebex.example', 'First Bank', 'BG80BNBG96611020345678', -1);
INSERT INTO users (ID, Code, Name, Name2) VALUES (1, 'U1', 'Administrator', 'Ivan Petrov');
INSERT INTO objects (ID, Code, Name, Name2) VALUES (1, 'S1', 'Store', 'Main store');
INSERT INTO partners (ID, Code, Company, MOL, City, Address, Bulstat, TaxNo, Email)
    VALUES (1, 'P1', 'Client Ltd', 'Maria Ivanova', 'Plovdiv', '5 Main St', '100000001', 'BG100000001', 'client@example.com');
INSERT INTO vatgroups (ID, Code, Name, VATValue) VALUES (1, 'A', '20%', 20), (2, 'B', '9%', 9);
INSERT INTO goodsgroups (ID, Code) VALUES (1, '01');
INSERT INTO goods (ID, Code, Name, Measure1, TaxGroup, GroupID, PriceIn, PriceOut1, PriceOut2)
    VALUES (1, 'G1', 'Apples', 'kg', 1, 1, 6, 10, 12), (2, 'G2', 'Bread', 'pcs', 2, 1, 3, 5, 6);
INSERT INTO store (GoodID, Qtty) VALUES (1, 40), (2, 70);
INSERT INTO lots (ID, SerialNo) VALUES (1, '');
INSERT INTO currencies (ID, Currency) VALUES (1, 'BGN');
INSERT INTO paymenttypes (ID, Name, PaymentMethod) VALUES (1, 'Cash', 1), (2, 'Bank transfer', 2);
INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VatOut, CurrencyID, LotID, Date, UserRealTime)
    VALUES (2, 12, 1, 1, 1, 1, 2, 6, 10, 2, 1, 1, '2026-12-01', '2026-12-01 10:20:00'),
           (2, 12, 2, 1, 1, 1, 3, 3, 5, 0.45, 1, 1, '2026-12-01', '2026-12-01 10:20:00');
INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type, Date, EndDate, UserID, ObjectID)
    VALUES (12, 2, 1, 40.35, 1, 1, 1, '2026-12-01', '2026-12-01', 1, 1);
INSERT INTO documents (Acct, OperType, InvoiceNumber, DocumentType, InvoiceDate, TaxDate, PaymentType)
    VALUES (12, 2, '0000000012', 0, '2026-12-01', '2026-12-01', 1);
