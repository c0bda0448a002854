CREATE TABLE Tarifs (
    Produit NVARCHAR(50) NOT NULL,
    Tranche NVARCHAR(20) NOT NULL,
    Annee INT NOT NULL,
    Prix DECIMAL(10, 3) NOT NULL,
    PRIMARY KEY (Produit, Tranche, Annee)
);
