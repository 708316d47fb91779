-- A small sample resort: two companies (RES1 = SD370 domain 10, RES2 = domain 20), areas, gates,
-- a cash desk, passages of a keycard and a barcode, and a catalogue with a ticket of each law control.
INSERT INTO G7Company VALUES ('RES1', 'Alpine Resort'), ('RES2', 'Valley Lifts');
INSERT INTO G7CashDesk VALUES ('RES1', '03', 'Main desk');
INSERT INTO GACSkiCompany VALUES ('RES1', 10), ('RES2', 20);
INSERT INTO PPO VALUES (10, 'Alpine', 0, 5, 1, 2, 3, 4), (20, 'Valley', 1, 7, NULL, NULL, NULL, NULL), (11, 'Summit area', 0, 5, NULL, NULL, NULL, NULL), (12, 'Restaurant', 0, 5, NULL, NULL, NULL, NULL);
INSERT INTO PPV VALUES (11, 10), (12, 11);
INSERT INTO GACSkiDomain VALUES (10, 5, 'Alpine', 5, 1), (20, 7, 'Valley', NULL, NULL), (11, 55, 'Summit area', NULL, NULL), (12, 56, 'Restaurant', NULL, NULL);
INSERT INTO GGR VALUES (1, 'Lift A', 'LA', 10, 0, 0, NULL), (2, 'Lift B', 'LB', 10, 0, 0, NULL), (3, 'Valley chair', 'VC', 20, 0, 0, NULL), (100, 'Cash desk 3', 'CD3', 10, 1, 1, 1);
INSERT INTO GMI VALUES (1, 1), (2, 1), (3, 1), (100, 0);
INSERT INTO GKI VALUES (100, 3);
INSERT INTO GGG VALUES (1);
INSERT INTO GLO VALUES (100, 42);
INSERT INTO XKV VALUES (1, 100, 'T-1');
INSERT INTO WDL VALUES (1, 100, 1207);
-- passages of keycard 1-4711 (ticket 5_03_1207) and of barcode 12-005003001208
INSERT INTO EEL VALUES ('2026-12-01 09:10:00', 1, '4711', 0, '5-3-1207', 104, 1, 51, 10, '4', '1', 1),
  ('2026-12-01 11:00:00', 1, '4711', 0, '5-3-1207', 104, 1, 51, 10, '4', '0', 2),
  ('2026-12-02 09:30:00', 1, '4711', 0, '5-3-1207', 104, 1, 51, 10, '3', '1', 1),
  ('2026-12-02 10:00:00', 12, '0', 5003001208, '12-5-3-1208', 103, 1, 3, 10, '0', '1', 2);
-- catalogue: customer types (kpnr) and validities (ktnr) of domain 10, application &H30 (48), OCC &H31 (49)
INSERT INTO GACSkiCustomerType VALUES (1, 'Adult', 1, 10, 1), (2, 'Child', 2, 10, 2);
INSERT INTO KRE VALUES (1), (2);
INSERT INTO GACSkiValidity VALUES (101, 'Hours', 14, 14, 0, 0, 48, 0, 10), (102, 'Free time', 25, 25, 0, 0, 48, 0, 10),
  (103, 'Day', 50, 50, 0, 0, 48, 0, 10), (104, '5 days', 51, 51, 0, 0, 48, 0, 10), (105, 'Points', 52, 52, 0, 0, 48, 0, 10),
  (106, 'Sections', 53, 53, 0, 0, 48, 0, 10), (107, 'Area days', 54, 54, 0, 0, 48, 0, 10), (108, 'Season deposit', 51, 58, 1, 0, 48, 0, 10),
  (109, 'OCC month', 1, 1, 0, 1, 49, 0, 10), (110, 'OCC points', 3, 3, 0, 1, 49, 0, 10), (111, 'OCC days', 6, 6, 0, 1, 49, 0, 10),
  (112, 'Area extension', 54, 54, 0, 0, 48, 0, 10);
INSERT INTO GACSkiHourCredit VALUES (101, 1, 10, 10);
INSERT INTO GACSkiFreetimeCredit VALUES (102, 2, 1, 5, 1);
INSERT INTO GACSkiTimeCredit VALUES (103, 2, 1), (109, 4, 1);
INSERT INTO GACSkiNoConsTimeCredit VALUES (104, 2, 5, 7, 0), (108, 2, 10, 120, 0), (111, 3, 3, 7, 0);
INSERT INTO GACSkiPointCredit VALUES (105, 2, 30, 100), (110, 2, 1, 50);
INSERT INTO GACSkiSectionCredit VALUES (106, 2, 1, '10,5,0,0,0,0,0', '1,2,0,0,0,0,0');
INSERT INTO GACSkiSection VALUES (1, 'Glacier'), (2, 'Summit');
INSERT INTO GACSkiMultiCredit VALUES (107, 2, 6, '11,12,0,0,0', '5,5,0,0,0', '20,10,0,0,0', '6,2,0,0,0', '6,2,0,0,0', 0, 0),
  (112, 2, 2, '11,0,0,0,0', '5,0,0,0,0', '2,0,0,0,0', '2,0,0,0,0', '2,0,0,0,0', 0, 0);
-- tickets (emitter domain 10): GCodeType 0 simple, 1 extension; OCC ids
INSERT INTO GACSkiTicket VALUES (201, 101, 1, 10, 0, NULL, NULL, NULL), (202, 102, 1, 10, 0, NULL, NULL, NULL), (203, 103, 1, 10, 0, NULL, NULL, NULL),
  (204, 104, 1, 10, 0, NULL, NULL, NULL), (205, 105, 1, 10, 0, NULL, NULL, NULL), (206, 106, 1, 10, 0, NULL, NULL, NULL),
  (207, 107, 1, 10, 0, NULL, NULL, NULL), (208, 108, 1, 10, 0, NULL, NULL, NULL), (209, 109, 1, 10, 0, 901, 911, 1),
  (210, 110, 1, 10, 0, 902, NULL, 1), (211, 111, 1, 10, 0, 903, NULL, 1), (212, 112, 1, 10, 1, NULL, NULL, NULL);
-- standard codes: CodeType 1 initial, 3 initial and expand (reloadable); EndValidity 1 defined value
INSERT INTO GACSkiTicketCodeStandard VALUES (201, 3, 1, 0, 1, 1, 0), (202, 1, 1, 0, 0, 0, 0), (203, 1, 1, 0, 0, 0, 0), (204, 3, 1, 0, 1, 1, 0),
  (205, 3, 1, 0, 1, 1, 1), (206, 1, 1, 0, 0, 0, 0), (207, 3, 1, 0, 0, 0, 0), (208, 1, 1, 0, 0, 0, 0), (209, 1, 1, 0, 0, 0, 0),
  (210, 1, 1, 0, 0, 0, 0), (211, 1, 1, 0, 0, 0, 0), (212, 2, 1, 1, 0, 0, 0);
INSERT INTO GACSkiTicketCodeFreetime VALUES (202, 500);
INSERT INTO GOccCashDesk VALUES (77, 'RES1', '03');
INSERT INTO GOccKey VALUES (5, 77, 1, 'alpine-occ-key');
INSERT INTO G7Ticket VALUES ('RES1', 'HRS', 'Hour card', 1, 1), ('RES1', 'FREE', 'Free time card', 1, 1), ('RES1', 'DAY', 'Day ticket', 1, 1),
  ('RES1', 'D5', '5-day ticket', 1, 1), ('RES1', 'PTS', 'Points card', 1, 1), ('RES1', 'SEC', 'Section ticket', 1, 1),
  ('RES1', 'AREA', 'Area days', 1, 1), ('RES1', 'DEP', 'Season deposit', 1, 1), ('RES1', 'OCCM', 'OCC month', 1, 1),
  ('RES1', 'OCCP', 'OCC points', 1, 1), ('RES1', 'OCCD', 'OCC days', 1, 1), ('RES1', 'EXT', 'Area extension', 1, 1);
INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'HRS', 1, 201, 101, 1), ('RES1', 'FREE', 1, 202, 102, 1),
  ('RES1', 'DAY', 1, 203, 103, 1), ('RES1', 'D5', 1, 204, 104, 1), ('RES1', 'PTS', 1, 205, 105, 1), ('RES1', 'SEC', 1, 206, 106, 1),
  ('RES1', 'AREA', 1, 207, 107, 1), ('RES1', 'DEP', 1, 208, 108, 1), ('RES1', 'OCCM', 1, 209, 109, 1), ('RES1', 'OCCP', 1, 210, 110, 1),
  ('RES1', 'OCCD', 1, 211, 111, 1), ('RES1', 'EXT', 1, 212, 112, 1);
-- SD370's own validity and customer rows for the product checks
INSERT INTO KLI (ktnr, wety, apid, ztty, ztwe, pnkt, g1nr, g2nr, g1bi, g1tg, gutg, varw) VALUES (103, '50', 48, 2, 1, 0, 10, NULL, NULL, NULL, 1, 45.5),
  (104, '51', 48, 2, 5, 0, 10, NULL, NULL, NULL, 7, 120), (105, '52', 48, 2, 30, 100, 10, NULL, NULL, NULL, 30, 60),
  (106, '53', 48, 2, 1, 0, 10, NULL, NULL, NULL, 1, 30), (107, '54', 48, 2, 6, 0, 11, 12, 3, 20, 20, 200);
INSERT INTO KLI (ktnr, wety, s1pu, s2pu) VALUES (109, '1', NULL, NULL);
UPDATE KLI SET s1pu = 10, s2pu = 5, s1bi = 1, s2bi = 2 WHERE ktnr = 106;
INSERT INTO TTU (ggnr, ktnr, kpnr) VALUES (42, 103, NULL), (42, 104, NULL), (42, 105, NULL), (42, 106, NULL), (42, 107, NULL), (42, 109, NULL), (42, NULL, 1);
INSERT INTO KGU VALUES (10, 103, 1), (10, 104, 1), (10, 107, 1);
-- a ticket of the second company (emitter domain 20), so that a card can hold two ski layers
INSERT INTO GACSkiValidity VALUES (113, 'Valley day', 50, 50, 0, 0, 48, 0, 20);
INSERT INTO GACSkiTimeCredit VALUES (113, 2, 1);
INSERT INTO GACSkiTicket VALUES (213, 113, 1, 20, 0, NULL, NULL, NULL);
INSERT INTO GACSkiTicketCodeStandard VALUES (213, 1, 1, 0, 0, 0, 0);
INSERT INTO G7Ticket VALUES ('RES1', 'VDAY', 'Valley day ticket', 1, 1);
INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'VDAY', 1, 213, 113, 1);
-- reload tickets (GCodeType 2 reload, 3 free time) offered in price group PG1 at cash desk model CDM
INSERT INTO GACSkiValidity VALUES (114, 'Reload days', 51, 59, 0, 0, 48, 0, 10), (115, 'Reload points', 52, 60, 0, 0, 48, 0, 10),
  (116, 'Free time reload', 25, 26, 0, 0, 48, 0, 10), (117, 'Reload days plain', 51, 61, 0, 0, 48, 0, 10);
INSERT INTO GACSkiTicket VALUES (250, 114, 1, 10, 2, NULL, NULL, NULL), (251, 115, 1, 10, 2, NULL, NULL, NULL), (252, 114, 2, 10, 2, NULL, NULL, NULL),
  (253, 117, 1, 10, 2, NULL, NULL, NULL), (254, 116, 1, 10, 3, NULL, NULL, NULL);
INSERT INTO GACSkiTicketCodeStandard VALUES (250, 2, 1, 0, 0, 0, 0), (251, 2, 1, 0, 0, 0, 0), (252, 2, 1, 0, 0, 0, 0), (254, 1, 1, 0, 0, 0, 0);
INSERT INTO G7Ticket VALUES ('RES1', 'R5', 'Reload days', 1, 1), ('RES1', 'RP', 'Reload points', 1, 1), ('RES1', 'RC', 'Reload child days', 1, 1),
  ('RES1', 'RN', 'Reload without standard', 1, 1), ('RES1', 'FRL', 'Free time reload', 1, 1), ('RES1', 'NOCAT', 'Free time voucher', 1, 1), ('RES1', 'NOLINK', 'Voucher', 1, 1);
INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'R5', 1, 250, 114, 1), ('RES1', 'RP', 1, 251, 115, 1),
  ('RES1', 'RC', 1, 252, 114, 2), ('RES1', 'RN', 1, 253, 117, 1), ('RES1', 'FRL', 1, 254, 116, 1);
INSERT INTO G7ReloadTicket VALUES ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'R51'), ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'RP1'), ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'RC1'),
  ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'RN1'), ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'D51'), ('RES1', 'D5', 'PG1', 'CDM', 'RES1', 'UNK1'),
  ('RES1', 'FREE', 'PG1', 'CDM', 'RES1', 'FRL1'), ('RES1', 'FREE', 'PG1', 'CDM', 'RES1', 'DAY1'), ('RES1', 'FREE', 'PG1', 'CDM', 'RES1', 'NOCAT1'), ('RES1', 'FREE', 'PG1', 'CDM', 'RES1', 'NOLINK1');
INSERT INTO G7LinkTicket (CompanyCode, TicketCode, PriceGroupCode, LinkedCode) VALUES ('RES1', 'NOCAT', 'PG1', 'DAY'), ('RES1', 'NOCAT', 'PG1', 'FRL');
