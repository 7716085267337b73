INSERT INTO Settings (ID, applicationName) VALUES (1, 'OT');
INSERT INTO Settings (ID, applicationName) VALUES (2, 'QDE');
INSERT INTO Settings (ID, applicationName) VALUES (3, 'QDS');
