-- A sample day for BDPdv, loaded after src/BDPdv.sql.
INSERT INTO PdvPrm (PdvPrm_Cve, PdvPrm_Tc, PdvPrm_VecPdv, PdvPrm_ImpSvr, PdvPrm_NomEmp)
VALUES ('0001', 20.0000, '1000', 'Caja Principal', 'Restaurante La Sierra')
GO
INSERT INTO PdvPlu (PdvPlu_Cve, PdvPlu_Des) VALUES
('1', 'Alimentos'), ('2', 'Bebidas'),
('10101', 'Tacos al pastor'), ('10102', 'Enchiladas'), ('10103', 'Salsa extra'),
('20101', 'Refresco'), ('20102', 'Cerveza'), ('88101', 'Servicio'), ('88931', 'Cargo'),
('91101', 'Efectivo'), ('91102', 'Dolares'), ('91201', 'Efectivo caja 2'), ('91301', 'Vales'),
('92101', 'Tarjeta'), ('92901', 'Credito'), ('94101', 'Cortesia'), ('94201', 'Descuento')
GO
-- Con 1 and 2 closed, Con 3 open.
INSERT INTO PdvCta VALUES
(1, '10', '01', '1', '0', 4, 3, 1, 20, 280, 150, 0, 46, 0, 0, 0, 0, 0, 25),
(2, '11', '01', '1', '0', 2, 1, 1, 40, 160, 0, 0, 30, 0, 0, 0, 0, 0, 15),
(3, '12', '01', '0', '0', 2, 1, 1, 0, 0, 0, 0, 12, 0, 0, 0, 0, 0, 0)
GO
INSERT INTO PdvCdx (PdvCdx_Cve, PdvCdx_Ptr, PdvCdx_Plu, PdvCdx_Can, PdvCdx_Sub, PdvCdx_Vod, PdvCdx_Fwd, PdvCdx_Mod) VALUES
(1, 1, '10101', 3, 300, '', '', '0'),
(2, 1, '20101', 4, 100, '', '', '0'),
(3, 2, '10102', 2, 250, '', '', '0'),
(4, 2, '20102', 5, 200, '', '', '0'),
(5, 2, '10101', 1, 100, 'V', '', '0'),
(6, 3, '10101', 3, 300, '', '', '0'),
(7, 3, '20101', 1, 25, '', 'f', '0'),
(8, 1, '88101', 1, 50, '', '', '0'),
(9, 1, '10103', 0, 0, '', '', '1'),
(10, 1, '88901', 1, 30, 'V', '', '0'),
(11, 2, '20101', 1, 25, 'V', '', '1'),
(12, 1, '88931', 1, 40, '', '', '0')
GO
INSERT INTO PdvPag VALUES
(1, 1, '91101', 300, 0, '9999', '01', '13:05'),
(2, 1, '94101', 46, 0, '9999', '01', '13:06'),
(3, 1, '92101', 150, 0, '9999', '01', '13:07'),
(4, 2, '91102', 200, 20, '9999', '01', '14:02'),
(5, 2, '91201', 100, 0, '9999', '01', '14:03'),
(6, 1, '91301', 80, 0, '9999', '01', '13:08'),
(7, 2, '94201', 30, 0, '9999', '01', '14:10'),
(8, 2, '92901', 10, 0, '9999', '01', '14:11'),
(9, 2, '91101', 999, 0, '0001', '01', '14:12')
GO
INSERT INTO PdvMca (PdvMca_Cve) VALUES ('01'), ('02')
GO
