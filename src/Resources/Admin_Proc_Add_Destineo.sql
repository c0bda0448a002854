DELETE FROM Tarifs WHERE Produit = 'Destineo' AND Annee = 2026;
INSERT INTO Tarifs (Produit, Tranche, Annee, Prix) VALUES
    ('Destineo', '0-35g', 2026, 0.421),
    ('Destineo', '35-50g', 2026, 0.473),
    ('Destineo', '50-100g', 2026, 0.694);
SELECT Produit, Tranche, Annee, Prix FROM Tarifs WHERE Produit = 'Destineo' AND Annee = 2026;
