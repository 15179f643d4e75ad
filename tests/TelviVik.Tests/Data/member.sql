-- A small member dataset: an airliner logged under two registrations with a photo, one with no operator,
-- a military aircraft with a unit, and a cancelled registration.
INSERT INTO tblManufacturer VALUES (1, 'Boeing'), (2, 'Airbus');
INSERT INTO tblSeries VALUES (1, 'B738'), (2, 'A320');
INSERT INTO tblCountry VALUES (1, 'United Kingdom');
INSERT INTO PRO_tbloperator VALUES (42, 'Speedbird Ltd');
INSERT INTO tblnonefield VALUES (1, 'Museum');
INSERT INTO PRO_tblfield VALUES (1, 'Heathrow');
INSERT INTO tblModel VALUES (1, '737-'), (2, 'A320-');
INSERT INTO tblVariant VALUES (1, '-800', 1), (2, '-200', NULL);
INSERT INTO tblNames VALUES (1, 'Next Gen');
INSERT INTO tblUnits VALUES (7, 'RAF');
INSERT INTO tblChildUnit VALUES (3, 1, '10 Sqn', 'TC');
INSERT INTO tbldataset (ID, Hex, FKcountry, Registration, FKseries, CN, FKoperator, FKnonefield, FKcmxo, FleetNo, FKfront, UID, FKsp2, FKmodel, FKvariant, OpComment, UseAsOp, Fleetname, SpecialMarks, FalseReg, acCode, FKParent, FKBaby, FKChild) VALUES
  (1, '400A01', 1, 'G-ABCD', 1, '1001', 42, NULL, 1, 'F1', 1, 1, NULL, 1, 1, NULL, 0, 'City of London', 'Retro', NULL, 'AC1', NULL, NULL, 0),
  (2, '400A02', 1, 'G-EFGH', 2, '2002', NULL, NULL, 1, NULL, NULL, 2, NULL, 2, 2, NULL, 0, NULL, NULL, 'G-FAKE', NULL, NULL, NULL, NULL),
  (3, '43C001', 1, 'ZZ123', 1, '3003', 42, 1, 502, NULL, NULL, 1, NULL, 1, 1, 'RAF Brize Norton', 1, 'Voyager', NULL, NULL, 'MIL', 7, 1, 3),
  (4, '400A04', 1, 'Canx', 1, '4004', 42, NULL, 1, NULL, NULL, 1, NULL, 1, 1, NULL, 0, NULL, NULL, NULL, NULL, NULL, NULL, NULL);
INSERT INTO logllp (ID, Registration, [when], [Where]) VALUES
  (1, 'G-ABCD', '2024-03-05 00:00:00', 'Heathrow'), (1, 'G-OLD1', '2023-01-10 00:00:00', 'Gatwick'),
  (3, 'ZZ124', '2024-06-01 00:00:00', 'Brize Norton');
INSERT INTO tblmyphotos VALUES (1, 'G-ABCD');
