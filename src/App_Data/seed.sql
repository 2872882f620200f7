-- The settings row points FTP at the image server that run.sh starts, whose root is the site's
-- Documents folder, and the web path at that folder as seen from /EMR/.
INSERT INTO hospital_settings (hospital_id, ftp_user_name, ftp_password, ftp_image_path, web_image_path)
VALUES (1, 'emrftp', 'emrftp', 'ftp://127.0.0.1:2121', '../Documents')
ON CONFLICT (hospital_id) DO NOTHING;

INSERT INTO patient (pt_no, patient_name) VALUES
    ('P0001', 'Sample Patient One'),
    ('P0002', 'Sample Patient Two')
ON CONFLICT (pt_no) DO NOTHING;
