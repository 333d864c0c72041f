-- One user (admin / admin) and the translations of the example's pages. Under nginx the page
-- path reaches the library empty, so the rows have sourcepage ''.
INSERT INTO [User] (User_ID, UserName, Password, Role, Email, Active) VALUES (1, 'admin', '21232F297A57A5A743894A0E4A801FC3', 'A', 'admin@example.org', 1);
INSERT INTO maxid (tablename, maxid) VALUES ('[User]', 1);
INSERT INTO sharc_translation VALUES ('', 'UsersTitle', 'Utilisateurs', 'Users', 'Gebruikers', 'Benutzer');
INSERT INTO sharc_translation VALUES ('', 'New', 'Ajouter', 'Add', 'Invoegen', 'Neu');
INSERT INTO sharc_translation VALUES ('', 'Grid:Users:ColumnTitle:Name', 'Nom', 'Name', 'Naam', 'Name');
INSERT INTO sharc_translation VALUES ('', 'Grid:Users:EditCaption', 'Modifier', 'Edit', 'Wijzigen', 'Bearbeiten');
INSERT INTO sharc_translation VALUES ('', 'Grid:Users:DeleteCaption', 'Supprimer', 'Delete', 'Verwijderen', 'Loeschen');
INSERT INTO sharc_translation VALUES ('', 'UserName', 'Utilisateur', 'User name', 'Gebruikersnaam', 'Benutzername');
INSERT INTO sharc_translation VALUES ('', 'M:Save/Delete/OK', 'Enregistrer/Supprimer/OK', 'Save/Delete/OK', 'Opslaan/Verwijderen/OK', 'Speichern/Loeschen/OK');
INSERT INTO sharc_translation VALUES ('', 'Back', 'Retour', 'Back', 'Terug', 'Zurueck');
