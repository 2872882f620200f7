-- Tables that the patient photo page reads and writes.
CREATE TABLE IF NOT EXISTS hospital_settings (
    hospital_id    integer PRIMARY KEY,
    ftp_user_name  varchar(100) NOT NULL,
    ftp_password   varchar(100) NOT NULL,
    ftp_image_path varchar(400) NOT NULL,
    web_image_path varchar(400) NOT NULL
);

CREATE TABLE IF NOT EXISTS patient (
    pt_no            varchar(20) PRIMARY KEY,
    patient_name     varchar(200) NOT NULL,
    photo_file_name  varchar(200),
    photo_updated_by varchar(50),
    photo_updated_on timestamp
);
