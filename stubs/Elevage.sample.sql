-- Sample rows of the stand-in Elevage database: programmes, a few elements and their information.
INSERT INTO ref_programme VALUES ('DI', 'Diffusion Infocentre'), ('CL', 'Contrôle laitier'), ('IA', 'Insémination');

INSERT INTO majic_element (id_element, num_colonne, num_ligne, type_panel, libelle) VALUES
    (1, 1, 1, 1, 'Animaux'),
    (2, 1, 2, 0, 'Bovins'),
    (3, 1, 3, 0, 'Mouvements'),
    (4, 2, 1, 1, 'Exploitations'),
    (5, 2, 2, 0, 'Elevages');
SELECT setval('majic_element_id_element_seq', 5);

INSERT INTO majic_element_info VALUES
    (2, 'DI', '2026-12-01 06:30', '00:12:40', 152340),
    (3, 'DI', '2026-12-01 06:45', '00:03:05', 48210),
    (5, 'DI', '2026-11-28 07:10', '00:01:15', 2310),
    (2, 'CL', '2026-11-30 22:00', '00:25:00', 98012);
