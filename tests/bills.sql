-- Test data beside the sample bill: store 26 (dealer type 2) with bill WB 7 and no customer,
-- stores 27 to 30 with long addresses for test prints, and bill WB 4 of store 25 whose
-- customer is missing.
INSERT INTO Store (StoreCode, Address1, Address2, Address3, Mobile, CityName, Pincode, DealerType) VALUES
    (26, '7 Beach Road', '', 'Fort Kochi', '9800000026', 'Kochi', '682001', 2),
    (27, '101 Long Street Number Forty Five Characters.', 'Second Address Line Ending In Letter Z', 'Near Park', '', 'Kochi', '682002', 1),
    (28, '101 Long Street Number Forty Five Characters.', '', 'Third Address Line Ending In Letter Q', '', 'Kochi', '682003', 1),
    (29, '101 Long Street Number Forty Five Characters.', 'Near Park', 'Fort Kochi', '', 'Kochi', '682004', 1),
    (30, '7 Beach Road', 'Opposite Government Higher Secondary School', '', '', 'Kochi', '682005', 1);

INSERT INTO Bill (StoreCode, TransDate, TransTime, TransSeries, TransNumber) VALUES (26, '2018-02-01', '09:15', 'WB', 7);
INSERT INTO BillDetail VALUES (currval('bill_transid_seq'), 1, 'Bandage Roll', '30051090', 'Piece', 'JNJ', 'BR0101', '2020-01-31', 3, 10, 0, 12, 0);

INSERT INTO Bill (StoreCode, TransDate, TransTime, TransSeries, TransNumber, CustomerCode) VALUES (25, '2018-01-10', '11:00', 'WB', 4, 'C999');
INSERT INTO BillDetail VALUES (currval('bill_transid_seq'), 1, 'Paracetamol 500', '30049099', 'Strip', 'CIP', 'PC2211', '2019-06-30', 1, 25.50, 0, 12, 0);
