-- Schema of the MajIC elements, in the Elevage database.
CREATE TABLE IF NOT EXISTS ref_programme (
    id_programme varchar(10) PRIMARY KEY,
    description varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS majic_element (
    id_element serial PRIMARY KEY,
    num_colonne smallint NOT NULL,
    num_ligne smallint NOT NULL,
    type_panel smallint NOT NULL,
    libelle varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS majic_element_info (
    id_element integer NOT NULL REFERENCES majic_element ON DELETE CASCADE,
    id_programme varchar(10) NOT NULL REFERENCES ref_programme,
    date_maj timestamp,
    duree interval,
    nb_record integer,
    PRIMARY KEY (id_element, id_programme)
);
