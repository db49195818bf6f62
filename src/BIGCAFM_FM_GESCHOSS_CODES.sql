-- Floor codes read by AcScriptObjects_IDGenBigGesch: CODE (e.g. OG1) -> Ebene (e.g. 01).
CREATE TABLE IF NOT EXISTS BIGCAFM_FM_GESCHOSS_CODES (CODE varchar(20) NOT NULL, Ebene varchar(20));
