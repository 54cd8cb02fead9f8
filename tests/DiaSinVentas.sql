-- A day with no sales and no persons: one closed account, not counted, paid in dollars with no
-- exchange rate.
INSERT INTO PdvCta VALUES (1, '10', '01', '1', '1', 0, 0, 0, 0, 100, 0, 0, 0, 0, 0, 0, 0, 0, 0)
GO
INSERT INTO PdvPag VALUES (1, 1, '91102', 100, 0, '9999', '01', '12:00')
GO
