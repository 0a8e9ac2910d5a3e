-- Example data: policy 2851 of client Jansen, a Peugeot on credit at WELRATIX (README).
insert into settings values ('AutoCom', 'PadMaex', 'd:\maex'), ('elements', 'subfolder', 'Elements'), ('berichtenverkeer', 'crypt', '0'),
  ('WELRATIX', 'autoTarievenUpdate', '1');
insert into instellingen values ('TP0042');
insert into landen values (1, 'Nederland', 'NL');
insert into maatschappijen values (1, 'WELRATIX', 'WELRATIX');
insert into produkten values (10, 1, 'Autofinanciering', 'PSAHK', '42', 7, 18, 75, 12, 84);
insert into code2code values ('welratix', 'maritalStatus', '1', 'ongehuwd'), ('welratix', 'maritalStatus', '2', 'gehuwd'),
  ('welratix', 'maritalStatus', '3', 'samenwonend'), ('welratix', 'maritalStatus', '4', 'weduwe'),
  ('welratix', 'maritalAgreement', '1', 'gemeenschap van goederen'), ('welratix', 'livingSituation', '1', 'koopwoning'),
  ('welratix', 'livingSituation', '2', 'huurwoning'), ('welratix', 'workingSituation', '1', 'vast'),
  ('welratix', 'fuelType', '1', 'benzine'), ('welratix', 'condition', '1', 'new'), ('welratix', 'condition', '0', 'used');
insert into adressen values (1, 'Dorpsstraat', 12, 'a', '1234AB', 'Utrecht', '0301234567');
insert into klanten (klant_id, adres_id, naam, vl, voornamen, mv, gebdatum, nationaliteit, iban, emailadres, emailenjn,
  burgstaat, kinderen, huidigeadres, woonsituatie, woonlasten)
  values (1, 1, 'Jansen', 'J.', 'Jan', 'M', '1980-05-01', 1, 'NL91ABNA0417164300', 'jan@example.org', 'J', 1, 0, '2015-01-01', 2, 850);
insert into inkomsten_lasten (klant_id, inkomsten_lasten, type, aard, beroep_id, omschrijving, instantie, plaats, begindatum,
  bedrag_netto, bedrag_bruto, pensioenopbouwviawerkgever) values (1, 1, 1, 1, 100, 'Monteur', 'Garage West', 'Utrecht',
  '2010-03-01', 2800, 3900, 'J');
insert into hoofddossiers values (1, 'D2851', '/tmp/dossiers/2851');
insert into polissen values (2851, 10, 501, 'K2851', 1);
insert into ref_kla_pol values (2851, 1, 1, 1);
insert into merken (merk, welratix_id, welratix_reference, bnpamcode) values ('Peugeot', 1, 'P', '11');
insert into labels (tp_id, produktkode, tariefkode, label, printlabel, voorwaarden, jaarrente, volgnr)
  values ('TP0042', 'PSAHK', '$2', 'Autofinanciering 4,99%', 'PSA', 'QT-VAC-1', 4.99, 1000);
insert into doelen (polis_id, merk, model, merktype, nieuw, bouwjaar, soortbrandstof, waarde, opties, accessoires,
  kostenrijklaar, korting, aanbetaling, inruilbedrag, aanschafprijsex)
  values (2851, 'Peugeot', '208', 'Allure', 1, 2025, 1, 24000, 500, 250, 750, 500, 3000, 0, 20000);
insert into kredietaanvragen values (2851, 1, 22000, 60, 0, 414.50, 4.99, 0, 0);
