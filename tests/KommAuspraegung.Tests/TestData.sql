-- Rows the tests start from, loaded by the stand-in after the schema.
INSERT INTO Mitarbeiter (Mitarbeiternr, Name, Vorname, Tgnummer) VALUES (1, 'Muster', 'Anna', 'TG1001')
GO
INSERT INTO MyKey_Tabelle (KeyName, Wert) VALUES ('KommunikationAuspraeggung', 1000)
GO
INSERT INTO Kommunikation (KommunikationNr, ThemaNr, Bezeichnung, aktiv, erstellt_am, mutiert_am, mutierer)
VALUES (1, 10, 'Kundenportal', 1, '2026-01-05T09:00:00', '2026-01-05T09:00:00', 1)
GO
INSERT INTO ThemaEntwicklung (ThemaEntwicklungnr, ThemaNr, Bezeichnung, mutiert_am, mutierer) VALUES
    (1, 50, 'Idee', '2026-01-01T10:00:00', 1),
    (2, 50, 'Umsetzung', '2026-03-01T10:00:00', 1),
    (1, 50, 'Idee', '2026-02-01T10:00:00', 1)
GO
INSERT INTO Zielgruppe (ZielgruppeNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer) VALUES
    (1, 'Mitarbeitende', 'Alle Mitarbeitenden', 1, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1),
    (2, 'Geschäftskunden', 'Kunden mit Firmenkonto', 1, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1),
    (3, 'Presse', 'Medienschaffende', 0, '2026-01-05T08:00:00', '2026-01-05T08:00:00', 1)
GO
INSERT INTO KommunkationAuspraegung (KommunikationAuspraegungNr, KommunikationNr, Bezeichnung, Beschreibung, aktiv, erstellt_am, mutiert_am, mutierer) VALUES
    (20, 1, 'Basis', 'Beschreibung der Basis', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (30, 1, 'Variante 30', 'Beschreibung 30', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (31, 1, 'Variante 31', 'Beschreibung 31', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (32, 1, 'Variante 32', 'Beschreibung 32', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (33, 1, 'Variante 33', 'Beschreibung 33', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (34, 1, 'Variante 34', 'Beschreibung 34', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (35, 1, 'Variante 35', 'Beschreibung 35', 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1)
GO
INSERT INTO KommunikationAuspraegung_Zielgruppe (KommAuspraegungZielgruppeNr, Kommunikationauspraegungnr, Zielgruppenr, aktiv, erstellt_am, mutiert_am, mutierer) VALUES
    (30, 30, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (31, 31, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (32, 32, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (33, 33, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (34, 34, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1),
    (35, 35, 1, 1, '2026-01-05T09:10:00', '2026-01-05T09:10:00', 1)
GO
