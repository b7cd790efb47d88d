-- Erster Login: ein Administrator und eine Gruppe mit vollen Rechten. Nach db/schema.sql ausführen.
-- Der Benutzer hat noch kein Kennwort (Password NULL): mit RKVView_HashPasswords = True lässt FMWebLayer.GetUserRowFromLogin
-- ihn erst herein, wenn das Programm sein Kennwort mit FMWebLayer.SetPassword(ds, Id, Kennwort) gesetzt hat
-- (gespeichert als "Base64(PasswordDeriveBytes(Kennwort, Salt));Salt", siehe db/README.md).
-- Rechte: ixXTab XId 1 verbindet Benutzer und Gruppe, XId 9 Gruppe und Recht (t_rkvvsecpolicy); GroupLevel 1 ist die
-- höchste Stufe (der Code prüft "<= 100" bzw. "< 100" für Administratoren). Ein Recht je Bereich (ProvidedName), den der Code
-- abfragt, und eines für den leeren Namen (allgemeines Recht); die einschränkenden Rechte (*_RestrictTo*) bekommt er nicht.
INSERT INTO [dbo].[ixGroup] ([Name], [Remark]) VALUES (N'Administratoren', N'Vollzugriff')
GO
INSERT INTO [dbo].[ixUser] ([User], [Name], [Status], [RZ], [ixFMS], [Tip]) VALUES (N'admin', N'Administrator', 10, 0, 0, 0)
GO
INSERT INTO [dbo].[ixXTab] ([XId], [Id1], [Id2])
SELECT 1, u.[Id], g.[Id] FROM [dbo].[ixUser] u, [dbo].[ixGroup] g WHERE u.[User] = N'admin' AND g.[Name] = N'Administratoren'
GO
INSERT INTO [dbo].[t_rkvvsecpolicy] ([Description], [ProvidedName], [GroupLevel], [AllowRead], [AllowWrite]) VALUES
	(N'Administrator ', N'', 1, 1, 1),
	(N'Administrator Auftragsverwaltung', N'Auftragsverwaltung', 1, 1, 1),
	(N'Administrator Baudokumentation', N'Baudokumentation', 1, 1, 1),
	(N'Administrator BaudokumentationFotos', N'BaudokumentationFotos', 1, 1, 1),
	(N'Administrator Baudokumentation_KI', N'Baudokumentation_KI', 1, 1, 1),
	(N'Administrator Brandschutz', N'Brandschutz', 1, 1, 1),
	(N'Administrator BrandschutzBuch', N'BrandschutzBuch', 1, 1, 1),
	(N'Administrator Buechermanagement', N'Buechermanagement', 1, 1, 1),
	(N'Administrator Dokumente_KI', N'Dokumente_KI', 1, 1, 1),
	(N'Administrator FMSBaum', N'FMSBaum', 1, 1, 1),
	(N'Administrator Firmenverwaltung', N'Firmenverwaltung', 1, 1, 1),
	(N'Administrator Flaechenmanagement', N'Flaechenmanagement', 1, 1, 1),
	(N'Administrator Flaechenmanagement_Bestand', N'Flaechenmanagement_Bestand', 1, 1, 1),
	(N'Administrator Flaechenmanagement_Planung', N'Flaechenmanagement_Planung', 1, 1, 1),
	(N'Administrator Flaechenmanagement_Versionsvergleich', N'Flaechenmanagement_Versionsvergleich', 1, 1, 1),
	(N'Administrator Flaechenmanagement_Versionsverwaltung', N'Flaechenmanagement_Versionsverwaltung', 1, 1, 1),
	(N'Administrator Klappenverwaltung', N'Klappenverwaltung', 1, 1, 1),
	(N'Administrator Klappenverwaltung_Zuweisungen', N'Klappenverwaltung_Zuweisungen', 1, 1, 1),
	(N'Administrator Kostenstellen', N'Kostenstellen', 1, 1, 1),
	(N'Administrator Kostenstellen_Bearbeiten', N'Kostenstellen_Bearbeiten', 1, 1, 1),
	(N'Administrator Kostenstellen_Bestand', N'Kostenstellen_Bestand', 1, 1, 1),
	(N'Administrator Kostenstellen_ManuelleEingabe', N'Kostenstellen_ManuelleEingabe', 1, 1, 1),
	(N'Administrator Kostenstellen_Planung', N'Kostenstellen_Planung', 1, 1, 1),
	(N'Administrator Kostenstellen_Versionsverwaltung', N'Kostenstellen_Versionsverwaltung', 1, 1, 1),
	(N'Administrator Lieferscheine', N'Lieferscheine', 1, 1, 1),
	(N'Administrator Liegenschaftsmanagement', N'Liegenschaftsmanagement', 1, 1, 1),
	(N'Administrator Markup', N'Markup', 1, 1, 1),
	(N'Administrator Objektmanagement', N'Objektmanagement', 1, 1, 1),
	(N'Administrator Personalbelegung', N'Personalbelegung', 1, 1, 1),
	(N'Administrator Personaldatenverwaltung', N'Personaldatenverwaltung', 1, 1, 1),
	(N'Administrator Projektmanagement', N'Projektmanagement', 1, 1, 1),
	(N'Administrator ProjektmanagementDigitaleBaustelle', N'ProjektmanagementDigitaleBaustelle', 1, 1, 1),
	(N'Administrator ProzessDokumente', N'ProzessDokumente', 1, 1, 1),
	(N'Administrator ProzessDokumenteAuflagenEinmalig', N'ProzessDokumenteAuflagenEinmalig', 1, 1, 1),
	(N'Administrator ProzessDokumenteAuflagenVorschrift', N'ProzessDokumenteAuflagenVorschrift', 1, 1, 1),
	(N'Administrator ProzessDokumenteAuflagenWiederkehrend', N'ProzessDokumenteAuflagenWiederkehrend', 1, 1, 1),
	(N'Administrator ProzessDokumenteIndexeingabe', N'ProzessDokumenteIndexeingabe', 1, 1, 1),
	(N'Administrator ProzessDokumenteNettoBrutto', N'ProzessDokumenteNettoBrutto', 1, 1, 1),
	(N'Administrator ProzessDokumenteShowVersicherung', N'ProzessDokumenteShowVersicherung', 1, 1, 1),
	(N'Administrator ProzessDokumenteTabBetriebskosten', N'ProzessDokumenteTabBetriebskosten', 1, 1, 1),
	(N'Administrator ProzessDokumenteTabMiete', N'ProzessDokumenteTabMiete', 1, 1, 1),
	(N'Administrator ProzessDokumenteTabVersicherung', N'ProzessDokumenteTabVersicherung', 1, 1, 1),
	(N'Administrator ProzessDokumenteTabVersicherungEditierbar', N'ProzessDokumenteTabVersicherungEditierbar', 1, 1, 1),
	(N'Administrator ProzessDokumenteTabVersicherungsevidenz', N'ProzessDokumenteTabVersicherungsevidenz', 1, 1, 1),
	(N'Administrator ProzessDokumente_BK_DocZuLieg', N'ProzessDokumente_BK_DocZuLieg', 1, 1, 1),
	(N'Administrator Reinigungsmanagement', N'Reinigungsmanagement', 1, 1, 1),
	(N'Administrator Reinigungsmanagement_Bestand', N'Reinigungsmanagement_Bestand', 1, 1, 1),
	(N'Administrator Reinigungsmanagement_Planung', N'Reinigungsmanagement_Planung', 1, 1, 1),
	(N'Administrator Reinigungsmanagement_Versionsverwaltung', N'Reinigungsmanagement_Versionsverwaltung', 1, 1, 1),
	(N'Administrator Ticketing', N'Ticketing', 1, 1, 1),
	(N'Administrator Ticketverwaltung', N'Ticketverwaltung', 1, 1, 1),
	(N'Administrator Umweltmanagement', N'Umweltmanagement', 1, 1, 1),
	(N'Administrator UmweltmanagementAlleAbschliessen', N'UmweltmanagementAlleAbschliessen', 1, 1, 1),
	(N'Administrator UmweltmanagementRechtsregister', N'UmweltmanagementRechtsregister', 1, 1, 1)
GO
INSERT INTO [dbo].[ixXTab] ([XId], [Id1], [Id2])
SELECT 9, g.[Id], p.[id] FROM [dbo].[ixGroup] g, [dbo].[t_rkvvsecpolicy] p WHERE g.[Name] = N'Administratoren' AND p.[Description] LIKE N'Administrator%'
GO
INSERT INTO [dbo].[WebConfig] ([NAME], [VALUE]) VALUES (N'RKVView_HashPasswords', N'True')
GO
