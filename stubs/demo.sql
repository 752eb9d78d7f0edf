-- Stand-in for a customer's company database: a handful of rows, dated from today, so that each of
-- the five marquee modes and the company-line fallback has something to show.
INSERT INTO parameter VALUES (1, 5, 1, 90, 30, 2);
INSERT INTO company VALUES ('Demo Traders', '12 Market Road', 'Civil Lines', 'Nagpur', date('now', 'localtime', '-60 days'), date('now', 'localtime', '+305 days'), 'DT');
INSERT INTO district VALUES (1, 'Nagpur'), (2, 'Wardha');
INSERT INTO party VALUES (1, 'Asha Medicals', 1, 1, 1000, 0, '9800000001', NULL, NULL),
  (12, 'Zero Balance Stores', 1, 2, 0, 0, '9800000002', NULL, NULL),
  (13, 'Sun Remedies', 2, 1, 0, 0, '9800000003', NULL, NULL);
INSERT INTO product VALUES (1, 'Paracetamol 500', 13, 10), (2, 'Cough Syrup', 13, 1), (3, 'Vitamin C', 13, 10),
  (4, 'Amoxicillin 250', 13, 10), (5, 'Cetirizine 10', 13, 10), (6, 'Insulin Pen', 13, 1);
INSERT INTO stock VALUES (1, 1, 'B101', date('now', 'localtime', '+20 days'), 12, 0, 25.5, 20, 15, '10+1', 2),
  (2, 1, 'C22', date('now', 'localtime', '+45 days'), 4, 0, 60, 52, 40, '', 0),
  (2, 2, 'C23', date('now', 'localtime', '+200 days'), 30, 0, 60, 52, 40, '', 0),
  (3, 1, 'V1', date('now', 'localtime', '+400 days'), 0, 0, 90, 80, 65, '5+1', 1.5),
  (4, 1, 'A7', date('now', 'localtime', '+50 days'), 20, 0, 45, 40, 30, '', 0),
  (5, 1, 'Z3', date('now', 'localtime', '+60 days'), 15, 0, 20, 18, 12, '', 0),
  (6, 1, 'N5', date('now', 'localtime', '+75 days'), 6, 0, 400, 380, 300, '', 0);
INSERT INTO purchase VALUES (1, 'P', 'INV-77', date('now', 'localtime', '-20 days'), date('now', 'localtime', '-20 days'), date('now', 'localtime', '+10 days'), 13, 5000, 2000, 4800, 0, 0, 0, 0);
INSERT INTO purchasedetail VALUES (1, 3, 'V1', 'Main', 10, 0, 0);
INSERT INTO sale VALUES (1, date('now', 'localtime', '-1 day'), 1, 500, 500, 0), (2, date('now', 'localtime'), 1, 800, 800, 0);
INSERT INTO saledetail VALUES (2, 3, 'V1', 'Main', 10, 0, 0);
INSERT INTO [money] VALUES (1, date('now', 'localtime', '-1 day'));
INSERT INTO moneydetail VALUES (1, 1, 300, 0);
INSERT INTO meeting VALUES (1, 1, date('now', 'localtime', '+2 days'), 'Discuss pending order', 1);
INSERT INTO operator VALUES (1, 'Programmer'), (2, 'Clerk');
INSERT INTO specialreminder VALUES (1, '1'), (2, '2');
INSERT INTO specialreminderdetail VALUES (1, date('now', 'localtime', '+3 days'), 'Licence renewal', 'Renew the drug licence', '9800000009'),
  (2, date('now', 'localtime', '+3 days'), 'Clerk note', 'Count the cash', '9800000010');
