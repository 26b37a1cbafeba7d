-- STAND-IN data (not part of the program): the tables of the Optima configuration database
-- (psql -v konfiguracja=1) and of one company database (-v konfiguracja=0) that the program
-- and the Optima stand-in use, with what a new company brings: the KP and KW document
-- definitions and contractor 1.
CREATE SCHEMA IF NOT EXISTS cdn;
CREATE SCHEMA IF NOT EXISTS dbo;
\if :konfiguracja
CREATE TABLE IF NOT EXISTS CDN.Bazy (Baz_BazID serial PRIMARY KEY, Baz_Nazwa varchar(100), Baz_NazwaBazy varchar(100));
\else
CREATE TABLE IF NOT EXISTS CDN.OkresyObrach (OOb_OObID int PRIMARY KEY, OOb_Symbol varchar(20));
CREATE TABLE IF NOT EXISTS CDN.SchematPlatnosci (SPL_SPLID serial PRIMARY KEY, SPL_PodmiotID int, SPL_RachunekNr0 varchar(51));
CREATE TABLE IF NOT EXISTS CDN.PracEtaty (PRE_PreId int PRIMARY KEY, PRE_PraId int, PRE_DataDo date);
CREATE TABLE IF NOT EXISTS CDN.Konta (Acc_AccID serial PRIMARY KEY, Acc_Numer varchar(50), Acc_SlownikTyp int, Acc_SlownikId int, Acc_OObId int);
CREATE TABLE IF NOT EXISTS CDN.Rachunki (BRa_BRaID int PRIMARY KEY, BRa_RachunekNr varchar(50));
CREATE TABLE IF NOT EXISTS CDN.DefinicjeDokumentow (DDf_DDfID int PRIMARY KEY, DDf_Symbol varchar(20));
CREATE TABLE IF NOT EXISTS CDN.Kontrahenci (Knt_KntId int PRIMARY KEY, Knt_Kod varchar(50));
CREATE TABLE IF NOT EXISTS CDN.Pracownicy (Pra_PraId int PRIMARY KEY, Pra_Kod varchar(50));
CREATE TABLE IF NOT EXISTS CDN.RaportyKB (BRp_BRpID serial PRIMARY KEY, Rachunek int, DataOtw date, DataZam date,
    NumerObcy varchar(50), Zamkniety int, Name varchar(50));
CREATE TABLE IF NOT EXISTS CDN.ZapisyKB (BZp_BZpID serial PRIMARY KEY, RaportKB int, Rachunek int, DefinicjaDokumentu int,
    DataDok date, Podmiot int, PodTypZrodla int, RachunekNr varchar(51), Opis varchar(1024), Kierunek int,
    KwotaKierunkowa numeric(15,2), KontoPrzeciwstawne varchar(50));
INSERT INTO CDN.DefinicjeDokumentow VALUES (1, 'KP'), (2, 'KW') ON CONFLICT DO NOTHING;
INSERT INTO CDN.Kontrahenci VALUES (1, '!NIEOKREŚLONY!') ON CONFLICT DO NOTHING;
\endif
