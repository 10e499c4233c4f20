-- Sample data for the example and the tests, loaded after src/Shopaid.sql.
INSERT INTO Client VALUES ('Good Health Pharmacy');

INSERT INTO Store (StoreCode, Address1, Address2, Address3, CityName, Pincode, Mobile, LandLine, Email, DLNumber, CIN, GSTIN, DealerType) VALUES
    (1, '12, Lakshmi Complex, Gandhi Bazaar Main Road', 'Basavanagudi, Opp. National High School', 'Near Bull Temple', 'Bengaluru', '560004',
        '9845012345', '080-26601234', 'store1@goodhealth.example', 'KA-B20-123456', 'U24230KA2010PTC012345', '29ABCDE1234F1Z5', 1),
    (2, '4, Sri Venkateshwara Complex, Sayyaji Rao Road', NULL, 'Opposite Devaraja Market, Near Clock Tower', 'Mysuru', NULL, '9845067890', NULL, NULL, 'KA-MY-654321', NULL, NULL, 0),
    (3, '7, Sree Raghavendra Arcade, Kalidasa Road', 'Vijayanagar', 'Near Chamundi Circle', 'Mysuru', NULL, NULL, NULL, NULL, 'KA-MY-777777', NULL, NULL, 0);

INSERT INTO StoreOption VALUES
    (1, 'ForwardFeed', '3'),
    (1, 'BillFooterMessage1', 'Get well soon'),
    (2, 'BillFooterMessage2', 'Thank you, visit again');

INSERT INTO Customer VALUES (101, 'Ravi Kumar', '29AAAPK1234A1Z2', '5th Cross', 'Jayanagar', NULL, '9900011223');

-- A 1: a registered customer, CGST and SGST; A 2: a walk-in, IGST and CESS; A 3: CGST and UTGST;
-- A 4: a customer who is not in Customer; B 1: the store that is no registered dealer; C 1: a third address line
INSERT INTO Bill (StoreCode, BillDate, BillSeries, BillNumber, BillTime, CustomerCode, CustomerName, Mobile, DoctorName,
                  PODStateName, PODState, TaxType, DiscountAmount, BillAmount, CGST, SGST, IGST, UTGST, CESS) VALUES
    (1, '2026-12-01', 'A', 1, '10:15', 101, NULL, NULL, 'Dr. Rao', 'Karnataka', '29', 1, 5.00, 151.20, 8.10, 8.10, 0, 0, 0),
    (1, '2026-12-01', 'A', 2, '11:40', 0, 'Meena', '9886000111', NULL, 'Tamil Nadu', '33', 2, 0, 449.50, 0, 0, 48.00, 0, 1.50),
    (1, '2026-12-01', 'A', 3, '12:05', 0, 'Arjun', NULL, NULL, 'Chandigarh', '04', 3, 0, 126.00, 4.25, 0, 0, 4.25, 0),
    (1, '2026-12-01', 'A', 4, '12:30', 999, 'Unknown', NULL, NULL, 'Karnataka', '29', 1, 0, 56.00, 3.00, 3.00, 0, 0, 0),
    (2, '2026-12-02', 'B', 1, '09:50', 0, 'Lata', NULL, NULL, 'Karnataka', '29', 1, 0, 120.00, 6.43, 6.43, 0, 0, 0),
    (3, '2026-12-02', 'C', 1, '10:05', 0, 'Kiran', NULL, NULL, 'Karnataka', '29', 1, 0, 120.00, 6.43, 6.43, 0, 0, 0);

INSERT INTO BillDetail VALUES
    (1, '2026-12-01', 'A', 1, 1, 'Paracetamol 500mg Tab', 'GSK', '30049099', 2, '2027-06-30', 56.00, 'GST 12%', 6.00),
    (1, '2026-12-01', 'A', 1, 2, 'Cough Syrup 100ml', 'CIP', '30049011', 1, '2027-03-31', 95.20, 'GST 12%', 10.20),
    (1, '2026-12-01', 'A', 2, 1, 'Insulin Pen 3ml', 'NOV', '30043110', 1, '2027-01-31', 449.50, 'GST 12%', 49.50),
    (1, '2026-12-01', 'A', 3, 1, 'Vitamin C Tab', 'ABT', '30045010', 3, '2028-02-29', 84.00, 'GST 5%', 4.00),
    (1, '2026-12-01', 'A', 3, 2, 'Bandage Roll', 'JNJ', '30051090', 1, '2029-09-30', 42.00, 'GST 12%', 4.50),
    (1, '2026-12-01', 'A', 4, 1, 'Paracetamol 500mg Tab', 'GSK', '30049099', 2, '2027-06-30', 56.00, 'GST 12%', 6.00),
    (2, '2026-12-02', 'B', 1, 1, 'Antacid Gel 200ml', 'ABB', '30049099', 1, '2027-08-31', 120.00, 'GST 12%', 12.86),
    (3, '2026-12-02', 'C', 1, 1, 'Antacid Gel 200ml', 'ABB', '30049099', 1, '2027-08-31', 120.00, 'GST 12%', 12.86);
