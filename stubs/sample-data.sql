-- Stand-in for what the rest of the hospital system enters (registration, dialysis requests and
-- prescriptions): sample rows for trying the Dialysis Schedule page. Loading it twice changes nothing.
INSERT INTO dialysis_params VALUES ('H1', 'Y'), ('H2', 'N') ON CONFLICT DO NOTHING;
INSERT INTO doctor VALUES ('D1', 'Meera Nair') ON CONFLICT DO NOTHING;
INSERT INTO patient VALUES
    ('P1001', 'Mr.', 'Ravi Kumar', 45, 0, 3, 'M'),
    ('P1002', 'Mrs', 'Anita Das', 62, 4, 0, 'F')
ON CONFLICT DO NOTHING;
INSERT INTO dialysis_request VALUES
    (1, 'P1001', 0, 'D1', '2026-12-10 09:30', '2026-12-16', 'OP'),
    (2, 'P1002', 5001, 'D1', '2026-12-11 11:00', '2026-12-17', 'IP')
ON CONFLICT DO NOTHING;
INSERT INTO dialysis_prescription VALUES
    (11, 1, '2026-12-10 10:15', 'Bicarbonate', 'Heparin', 'Unfractionated', 'Thrice weekly', 4, 62.5, 300, 500, 200, 5000, 'Y'),
    (12, 2, '2026-12-11 12:00', 'Acetate', 'Enoxaparin', 'Low molecular weight', 'Twice weekly', 3.5, 54.0, 250, 500, 100, 4000, 'N')
ON CONFLICT DO NOTHING;
