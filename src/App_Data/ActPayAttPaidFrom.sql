-- 付款對象：每張傳票至多一筆
CREATE TABLE ActPayAttPaidFrom (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acpPayNo1 smallint NOT NULL,
    acpOption tinyint NULL,
    acpWho nvarchar(100) NULL,
    acpFullTxt nvarchar(500) NULL,
    CONSTRAINT PK_ActPayAttPaidFrom PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1)
);
