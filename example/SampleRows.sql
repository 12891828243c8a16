-- Sample rows for the example: store 7, terminal 1, till 1 of user cashier, opened 2026-12-16.
INSERT INTO Setup VALUES ('Harbour Retail Ltd');
INSERT INTO Store VALUES (7, 'HARBOUR MART', 'Quayside',
    'Unit 4, Harbour Trade Park, Old Quay Road West', 'Near Fish Market', '', 'Portsmouth', 'PO1 3LJ',
    '023 9200 0000', 'TIN-339201', 'CST-11872');
INSERT INTO TillHeader (TillID, StoreCode, TerminalNumber, OpenedBy, TillStatus, OpenDate, OpenTime,
    OpeningBalance, CashDenomination, CashDenominationForMC, CashDenominationTotal, CashDeclared,
    CouponDeclared, CardDeclared, ChequeDeclared, NoOfCouponsDeclared, NoOfCardSlipsDeclared, NoOfChequesDeclared)
VALUES (1, 7, 1, 'cashier', 0, '2026-12-16', '2026-12-16 08:30:00',
    500, '1:2|2:1|3:5|4:2|5:3|6:4|7:2|8:35|', '1:500:3|2:100:4|', 3245, 3245,
    150, 780, 50, 3, 4, 1);
INSERT INTO Currency VALUES (1, 'Rupee 500'), (2, 'Dollar 100');
INSERT INTO Sales VALUES (7, 1, 1, 'Cash', 4200), (7, 1, 1, 'Credit', 300), (7, 1, 1, 'Coupon', 150), (7, 1, 1, 'Card', 800);
INSERT INTO CustomerReceipts VALUES (7, 1, 1, 'Cash', 300), (7, 1, 1, 'Cheque', 50), (7, 1, 1, 'Card', 100);
INSERT INTO SupplierPayments VALUES (7, 1, 1, 'Cash', 200), (7, 1, 1, 'Cheque', 75);
INSERT INTO CashPickUps VALUES (7, 1, 1, '2026-12-16', 1500);
INSERT INTO PettyCash VALUES (7, 1, 1, 'In', 100), (7, 1, 1, 'Out', 40);
