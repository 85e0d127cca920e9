-- The sample page's bill: WB 3 of 2018-01-10 at store 25.
INSERT INTO Setup VALUES ('Sample Medicals');

INSERT INTO Store VALUES (25, '12 Market Road, Near Clock Tower', 'Gandhi Nagar', 'Opp. Bus Stand',
    '9876543210', '0484-2345678', 'store25@example.com', 'Kochi', '682001', 'KL-EKM-20B-1234',
    'U24230KL2017PTC012345', '32ABCDE1234F1Z5', 1, 2, 'Thank you. Visit again.', 'Get well soon.');

INSERT INTO StoreOption VALUES (25, 'ForwardFeed', '2');

INSERT INTO Customer VALUES ('C001', 'Anita Menon', '32AAAPM1234C1Z2', '45 Lake View', 'Panampilly Nagar',
    'Kochi', '9847012345');

INSERT INTO Bill (StoreCode, TransDate, TransTime, TransSeries, TransNumber, CustomerCode, DoctorName, PODState, PODStateName, TaxType)
VALUES (25, '2018-01-10', '10:42', 'WB', 3, 'C001', 'Dr. Ravi Kumar', '32', 'Kerala', 1);

INSERT INTO BillDetail VALUES
    (currval('bill_transid_seq'), 1, 'Paracetamol 500', '30049099', 'Strip', 'CIP', 'PC2211', '2019-06-30', 2, 25.50, 0, 12, 0),
    (currval('bill_transid_seq'), 2, 'Cough Syrup 100ml', '30049011', 'Bottle', 'DAB', 'CS0917', '2019-09-30', 1, 95, 5, 18, 0);
