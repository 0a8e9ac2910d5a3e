-- Maex database: the tables and columns that BranoDex and BeldaVan use, in their plainest form.
-- SQL Anywhere functions that the given SQL calls:
create function isnull(anycompatible, anycompatible) returns anycompatible language sql as 'select coalesce($1, $2)';
create function today() returns date language sql as 'select current_date';

create table settings (section varchar(60), setting varchar(60), value varchar(255));
create table instellingen (tp_id varchar(20));
create table code2code (bericht varchar(20), veld varchar(60), codemaex varchar(60), code varchar(60));
create table landen (land_id integer primary key, land varchar(60), codekx varchar(10));
create table maatschappijen (maatschappij_id integer primary key, naam varchar(60), mijkode varchar(20));
create table produkten (produkt_id integer primary key, maatschappij_id integer, omschrijving varchar(80),
  produktkode varchar(20), ka_prodid varchar(20), concepttype integer, min_leeftijd integer, max_leeftijd integer,
  min_lpt integer, max_lpt integer);
create table adressen (adres_id integer primary key, straat varchar(80), huisnr integer, huisnr_tv varchar(10),
  postkode varchar(10), plaats varchar(60), telefoonnr varchar(20));
create table klanten (klant_id integer primary key, adres_id integer, naam varchar(80), vv varchar(20), vl varchar(20),
  voornamen varchar(80), mv varchar(1), gebdatum date, nationaliteit integer, tel_mobiel varchar(20), iban varchar(34),
  emailadres varchar(120), emailenjn varchar(1), bellenjn varchar(1), smsjn varchar(1),
  burgstaat integer, huwelijksevw integer, gescheiden integer, kinderen integer, huidigeadres date, woonsituatie integer,
  woonlasten numeric(12,2), hypotheeksaldo numeric(12,2), alimentatie numeric(12,2), huurtoeslag numeric(12,2),
  brutokinderalimentatieuitg numeric(12,2), kinderopvanguitgave numeric(12,2), kinderopvangtoeslag numeric(12,2),
  partneralimentatieink numeric(12,2), kinderalimentatieink numeric(12,2),
  partneralimentatiedatum date, kinderalimentatiedatum date);
create table bedrijven (bedrijf_id serial primary key, klant_id integer, naam varchar(80), kvknr varchar(20), datumoprichting date);
create table inkomsten_lasten (inkomsten_lasten_id serial primary key, klant_id integer, inkomsten_lasten integer, type integer,
  aard integer, beroep_id integer, omschrijving varchar(80), instantie varchar(80), plaats varchar(60), telefoonnr varchar(20),
  begindatum date, einddatum date, bedrag_netto numeric(12,2), bedrag_bruto numeric(12,2), brutomaandpensprem numeric(12,2),
  vaste13emaandperjaar varchar(1), pensioenopbouwviawerkgever varchar(1));
create table hoofddossiers (hoofddossier_id integer primary key, dossiernr_old varchar(20),
  pdffolder varchar(255), pdffolder2 varchar(255), pdffolder3 varchar(255));
create table dossiers (dossier_id serial primary key, hoofddossier_id integer, urgent integer, wijzigbaar integer, type integer,
  datum_tijd timestamp, genoteerd_id integer, dossier text);
create table polissen (polis_id integer primary key, produkt_id integer, subagent_id integer, polisnr varchar(40), gewijzigd_id integer);
create table ref_kla_pol (polis_id integer, klant_id integer, hoofddossier_id integer, kontraktantnr integer);
create table merken (merk_id serial primary key, merk varchar(60), welratix_id integer, welratix_reference varchar(20), bnpamcode varchar(10));
create table modellen (model_id serial primary key, merk varchar(60), model varchar(80), type varchar(80), mijkode varchar(20),
  external_id varchar(40), autotype varchar(20), type_gmac varchar(20));
create table labels (label_id serial primary key, tp_id varchar(20), produktkode varchar(20), tariefkode varchar(10),
  label varchar(120), printlabel varchar(60), voorwaarden varchar(40), fdnprod_id varchar(40), einddatum date,
  merk_id integer, volgnr integer, updatedatum date, min_lpt integer, max_lpt integer, min_bedrag numeric(12,2),
  max_bedrag numeric(12,2), staatobject integer, jaarrente numeric(8,4), min_aanb numeric(12,2), max_aanb numeric(12,2),
  min_slot numeric(12,2), max_slot numeric(12,2));
create table welratix (label_id integer, description text);
create table doelen (doel_id serial primary key, polis_id integer, merk varchar(60), model varchar(80), merktype varchar(80),
  nieuw integer, bouwjaar integer, datumkentekendeel1 date, kenteken varchar(12), chassisnr varchar(20), kmstand integer,
  kmpj integer, soortbrandstof integer, tefinvzb numeric(12,2), inexbtw integer, inruilkenteken varchar(12),
  waarde numeric(12,2), opties numeric(12,2), accessoires numeric(12,2), kostenrijklaar numeric(12,2), korting numeric(12,2),
  aanbetaling numeric(12,2), inruilbedrag numeric(12,2), aanschafprijsex numeric(12,2));
create table kredietaanvragen (polis_id integer, label integer, leenbedrag numeric(12,2), looptijd integer, restsaldo numeric(12,2),
  termijnbedrag numeric(12,2), jaarrente numeric(8,4), dkperc numeric(8,4), uitstel integer);
create table uitbetalingen (uitbetaling_id serial primary key, polis_id integer, klant_id integer, type integer, kontrakttype integer,
  status_inlossing integer, naam varchar(80), polisnr varchar(40), bedrag numeric(12,2), termijnbedrag numeric(12,2));
create table fdnverkeer (fdnverkeer_id serial primary key, polis_id integer, maatschappij_id integer, datum timestamp, status integer,
  gebruiker_id integer, produkt_id integer, label_id integer, leenbedrag numeric(12,2), looptijd integer, dkperc numeric(8,4),
  restsaldo numeric(12,2), fdnvolgnr integer, pad_ontvangstbericht varchar(255), pad_zendbericht varchar(255),
  datum_antw timestamp, opmerking varchar(255), aanvraagnr varchar(40));
create table polis_mijen (polis_id integer, mijkode varchar(20), acnbekey varchar(255));
create table gebruikersgroepen (gebruikersgroep_id integer primary key, omschrijving varchar(60));
create table notifications (notification_id serial primary key, datumtijd timestamp, afzender varchar(60),
  gebruikersgroep_id integer, polis_id integer, opmerking text);
