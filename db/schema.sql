CREATE TABLE IF NOT EXISTS SystemSettings (
    DialogTitle text NOT NULL DEFAULT '',
    DialogLogoFileName text NOT NULL DEFAULT ''
);
INSERT INTO SystemSettings SELECT WHERE NOT EXISTS (SELECT FROM SystemSettings);
