CREATE TABLE regedit (
    re_pc       VARCHAR(50)  NOT NULL,
    re_user     VARCHAR(50)  NOT NULL,
    re_software VARCHAR(50)  NOT NULL,
    re_profil   VARCHAR(50)  NOT NULL,
    re_detail   VARCHAR(100) NOT NULL,
    re_nomprop  VARCHAR(50)  NOT NULL,
    re_valprop  VARCHAR(255) NULL,
    PRIMARY KEY (re_pc, re_user, re_software, re_profil, re_detail, re_nomprop)
);
