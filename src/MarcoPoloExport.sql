-- The back office's tables that MarcoPoloExport reads, on PostgreSQL.
-- linq2db quotes the names that hold a capital letter, so they are created quoted here.
CREATE TABLE IF NOT EXISTS "CarteFidel" (id integer PRIMARY KEY, intitule smallint NOT NULL, prenom text, nom text,
    email text, tel text, mobile text, "isOptOut" boolean NOT NULL, adr text NOT NULL, adr2 text, cp text, ville text,
    "moisNaiss" integer, "anneeNaiss" integer, "dateCreation" timestamp NOT NULL, "dateModif" timestamp NOT NULL,
    "idMag" integer NOT NULL);
CREATE TABLE IF NOT EXISTS "FournMag" (id integer PRIMARY KEY, type integer NOT NULL, raison_sociale text);
CREATE TABLE IF NOT EXISTS "Categorie" (id integer PRIMARY KEY, nom text);
CREATE TABLE IF NOT EXISTS "SousCategorie" (id integer PRIMARY KEY, "idCat" integer NOT NULL, nom text);
CREATE TABLE IF NOT EXISTS "Model" (id integer PRIMARY KEY, nom text, visible boolean NOT NULL,
    "idSCat" integer NOT NULL, "idFourn" integer NOT NULL);
CREATE TABLE IF NOT EXISTS "Couleur" (id integer PRIMARY KEY, nom text);
CREATE TABLE IF NOT EXISTS "Taille" (id integer PRIMARY KEY, nom text);
CREATE TABLE IF NOT EXISTS "Article" (id integer PRIMARY KEY, "idMod" integer NOT NULL, "idCouleur" integer NOT NULL,
    "idTaille" integer NOT NULL, visible boolean, "codeB_EAN" text);
CREATE TABLE IF NOT EXISTS "StatAchat" ("idMod" integer NOT NULL, "idArt" integer NOT NULL, date timestamp NOT NULL);
CREATE TABLE IF NOT EXISTS "Vente" (id integer PRIMARY KEY, "idCarte" integer, "idMag" integer NOT NULL,
    date timestamp NOT NULL, montant numeric(12,2) NOT NULL);
CREATE TABLE IF NOT EXISTS "VenteLigne" (id integer PRIMARY KEY, "idVente" integer NOT NULL, "idArt" integer NOT NULL,
    qte integer NOT NULL, montant numeric(12,2) NOT NULL);
CREATE TABLE IF NOT EXISTS "VentePaiement" (id integer PRIMARY KEY, "idVente" integer NOT NULL, mode text NOT NULL,
    montant numeric(12,2) NOT NULL);
