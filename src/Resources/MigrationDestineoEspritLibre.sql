DELETE FROM Tarifs WHERE Produit = 'Destineo Esprit Libre' AND Annee = 2026;
INSERT INTO Tarifs (Produit, Tranche, Annee, Prix) VALUES
    ('Destineo Esprit Libre', '0-35g', 2026, 0.452),
    ('Destineo Esprit Libre', '35-50g', 2026, 0.508),
    ('Destineo Esprit Libre', '50-100g', 2026, 0.741);
SELECT Produit, Tranche, Annee, Prix FROM Tarifs WHERE Produit = 'Destineo Esprit Libre' AND Annee = 2026;
