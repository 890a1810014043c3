-- Rows for the example: one employee, a communication with two variants, three target groups
-- (Presse inactive) with one linked to variant 1. Loaded by the stand-in after the schema.
INSERT INTO Mitarbeiter (Mitarbeiternr, Name, Vorname, Tgnummer) VALUES (1, 'Muster', 'Anna', 'TG1001')
GO
INSERT INTO Kommunikation (KommunikationNr, ThemaNr, Bezeichnung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (1, 10, 'Einführung Kundenportal', 1, '2026-01-05T09:00:00', '2026-01-05T09:00:00', 1)
GO
INSERT INTO KommunkationAuspraegung (KommunikationAuspraegungNr, KommunikationNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (1, 1, 'Intranet', 'Meldung im Intranet für alle Mitarbeitenden', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1)
GO
INSERT INTO KommunkationAuspraegung (KommunikationAuspraegungNr, KommunikationNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (2, 1, 'Kundenbrief', 'Brief an die Geschäftskunden', 1, '2026-01-05T09:20:00', '2026-01-05T09:20:00', 1)
GO
INSERT INTO MyKey_Tabelle (KeyName, Wert) VALUES ('KommunikationAuspraeggung', 2)
GO
INSERT INTO Zielgruppe (ZielgruppeNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (1, 'Mitarbeitende', 'Alle Mitarbeitenden', 1, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1)
GO
INSERT INTO Zielgruppe (ZielgruppeNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (2, 'Geschäftskunden', 'Kunden mit Firmenkonto', 1, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1)
GO
INSERT INTO Zielgruppe (ZielgruppeNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (3, 'Presse', 'Medienschaffende', 0, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1)
GO
INSERT INTO KommunikationAuspraegung_Zielgruppe (KommAuspraegungZielgruppeNr, Kommunikationauspraegungnr, Zielgruppenr, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (1, 1, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1)
GO
