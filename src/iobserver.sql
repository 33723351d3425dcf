-- The reference data file iobserver.db at version 4.2.0: the build turns this text into
-- iobserver.db beside observer.exe. checkdbdata copies it to observer.db when there is none,
-- and copies TEXTS and LPSYSTEMS out of it when it upgrades an older observer.db.
CREATE TABLE SYSTEM(variable TEXT PRIMARY KEY, value TEXT);
INSERT INTO SYSTEM(variable, value) VALUES
('VERSION', '4.2.0'),
('FIRSTLAUNCH', '0'),
('ADMINISTRATOR', '127.0.0.1'),
('ADMINISTRATORPORT', '8501'),
('SERVERPORT', '8502'),
('MULTICASTMEDIAPORT', '8505'),
('VIRTUALPORT', '8506'),
('SESSIONID', '0');

CREATE TABLE LOCAL(variable TEXT PRIMARY KEY, value TEXT);
INSERT INTO LOCAL(variable, value) VALUES
('LANGUAGE', '0'),
('MONITORS', '1'),
('EVENTFORM', '0'),
('EVENTSHOWALL', '0'),
('EVENTCOUNT', '50'),
('EVENTSOUND', ''),
('ALARMSOUND', ''),
('PTZSENSITIVITY', '5'),
('PILOTMODE', '0'),
('MAPSYMBOLSIZE', '24'),
('MAPTARGET', '0'),
('MAPZOOM', '0'),
('MAPSYNCHRONIZATION', '3'),
('MAPTOP', '0'),
('UPSAMPLING', '0'),
('MAPEVENTTIME1', '1'),
('MAPEVENTTIME2', '4'),
('MAPEVENTTIME3', '4'),
('WORKSPACESHOW', '0'),
('AUTOLOGIN', '__EMPTY__'),
('HOTSPOT', '0'),
('ASPECTRATIO', '1'),
('VERSIONCHECK', '1'),
('UPDATEUSER', ''),
('UPDATEPASSWORD', ''),
('UPDATEDOMAIN', ''),
('VIDEONOMESSAGE', '0'),
('MAXDIGITALZOOM', '1'),
('USERCODE', '__VERSION__'),
('EVENTRESET', '0'),
('EVENTCHANGE', '15');

CREATE TABLE TEXTS(class TEXT, id INTEGER, english TEXT, czech TEXT, german TEXT, turkish TEXT, slovak TEXT, PRIMARY KEY(class,id));
INSERT INTO TEXTS(class, id, english, czech, german, turkish, slovak) VALUES
('fMonitors', 1, 'One monitor', 'Jeden monitor', 'Ein Monitor', 'Bir monitör', 'Jeden monitor'),
('fMonitors', 2, 'Two monitors', 'Dva monitory', 'Zwei Monitore', 'İki monitör', 'Dva monitory'),
('fMonitors', 3, 'Three monitors', 'Tři monitory', 'Drei Monitore', 'Üç monitör', 'Tri monitory'),
('fMonitors', 4, 'Four monitors', 'Čtyři monitory', 'Vier Monitore', 'Dört monitör', 'Štyri monitory'),
('fMonitors', 5, 'Another count:', 'Jiný počet:', 'Andere Anzahl:', 'Başka bir sayı:', 'Iný počet:'),
('fMonitors', 6, 'The screen resolution is too low: each monitor needs at least 1024 x 720 pixels.', 'Rozlišení obrazovky je příliš nízké: každý monitor potřebuje alespoň 1024 x 720 pixelů.', 'Die Bildschirmauflösung ist zu niedrig: jeder Monitor braucht mindestens 1024 x 720 Pixel.', 'Ekran çözünürlüğü çok düşük: her monitör en az 1024 x 720 piksel gerektirir.', 'Rozlíšenie obrazovky je príliš nízke: každý monitor potrebuje aspoň 1024 x 720 pixelov.'),
('fMonitors', 7, 'Monitors', 'Monitory', 'Monitore', 'Monitörler', 'Monitory'),
('fMonitors', 8, 'OK', 'OK', 'OK', 'Tamam', 'OK'),
('fObserver', 1, 'Observer', 'Observer', 'Observer', 'Observer', 'Observer');

CREATE TABLE LPSYSTEMS(id INTEGER PRIMARY KEY, configfile TEXT, english TEXT, czech TEXT, german TEXT, turkish TEXT, slovak TEXT);
INSERT INTO LPSYSTEMS(id, configfile, english, czech, german, turkish, slovak) VALUES
(1, 'generic.cfg', 'Generic', 'Obecný', 'Allgemein', 'Genel', 'Všeobecný');
