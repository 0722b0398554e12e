-- Stand-in rights tables (InterServices database): the registered applications and the rights granted.
-- psql variable :login is the user that gets the MODE_ADMIN execution right.
CREATE TABLE IF NOT EXISTS application_referencee (
    nom varchar(50) PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS droit_accorde (
    login varchar(50) NOT NULL,
    code varchar(50) NOT NULL,
    permission varchar(20) NOT NULL,
    PRIMARY KEY (login, code, permission)
);

INSERT INTO application_referencee VALUES ('MajIC') ON CONFLICT DO NOTHING;
INSERT INTO droit_accorde VALUES (:'login', 'MODE_ADMIN', 'Execution') ON CONFLICT DO NOTHING;
