-- Made-up data for the database stand-in.
INSERT INTO Asort VALUES (1, 'Napoje'), (2, 'Słodycze');
INSERT INTO Magazyn VALUES (1, 'Sklep'), (2, 'Magazyn główny'), (3, 'Hurtownia');
INSERT INTO JM VALUES (1, 'szt.'), (2, 'kg'), (3, 'zgrz.');
INSERT INTO Kontrahent VALUES (1, 'Tłocznia Soków Sp. z o.o.');

INSERT INTO Towar (TowId, AsId, Kod, Nazwa, Skrot, Opis1, CenaDet, CenaHurt, CenaDod, CenaNoc, CenaEw, Stawka, JMId, CKU, PoziomCen, IleWCalosci, Zmiana, Aktywny, Producent) VALUES
(1, 1, '5900000000011', 'Woda mineralna 1,5l', 'Woda', 'Woda niegazowana', 1.00, 0.90, 0.95, 1.10, 0.60, 2300, 1, '101', 0, 1, '2026-11-02 08:15:00', 1, NULL),
(2, 1, '5900000000035', 'Sok pomarańczowy 1l', '', '', 4.00, 3.60, 3.80, 4.40, 2.50, 500, 1, '102', 0, 12, '2026-11-03 09:00:00', 1, 1),
(3, 2, '5900000000042', 'Czekolada mleczna 100g', '', '', 5.00, 4.50, 4.80, 5.50, 3.20, 800, 1, '201', 0, 1, '2026-11-04 10:30:00', 1, NULL),
(4, 2, '5900000000059', 'Baton wycofany', '', '', 2.00, 1.80, 1.90, 2.20, 1.00, 2300, 1, '202', 0, 1, '2026-10-01 12:00:00', 0, NULL),
(5, 1, '1234', 'Bułka kajzerka', '', '', 0.50, 0.45, 0.48, 0.55, 0.30, 500, 1, '103', 0, 1, '2026-11-05 06:00:00', 1, NULL),
(6, 2, '200000100000?', 'Szynka wędzona', '', '', 30.00, 27.00, 28.50, 33.00, 20.00, 500, 2, '203', 0, 1, '2026-11-06 07:00:00', 1, NULL),
(7, 2, '5900000000066', 'Guma do żucia', '', '', 1.50, 1.35, 1.40, 1.65, 0.90, 2300, 1, '204', 1, 1, '2026-11-07 11:00:00', 1, NULL),
(8, 1, '5900000000073', 'Gazeta codzienna', '', '', 3.50, 3.50, 3.50, 3.50, 3.00, -1, 1, '104', 0, 1, '2026-11-08 05:00:00', 1, NULL);

INSERT INTO KodDod VALUES (1, '5900000000028', 1, 6);
INSERT INTO Notatki VALUES (2, 147, '3');
INSERT INTO Istw SELECT TowId, 1, 10 * TowId FROM Towar;
INSERT INTO Istw SELECT TowId, 2, 100 + TowId FROM Towar;
