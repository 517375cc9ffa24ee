-- Code tables for the default year :y and the year before, and the menu rows granting both pages.
-- Loaded with psql -v y=<ROC year>.
INSERT INTO codDepartName VALUES ('D01', '會計室'), ('D02', '總務處'), ('D03', '資訊中心');
INSERT INTO codAccKindName VALUES ('1', '經常門'), ('2', '資本門');
INSERT INTO codBgtSource VALUES (:y, '1', '國庫撥款'), (:y, '2', '自籌收入'), (:y - 1, '1', '國庫撥款');
INSERT INTO codPlanCode VALUES
    (:y, 'P01', '一般行政', 1, NULL, NULL, NULL),
    (:y, 'P0101', '行政管理', 2, NULL, NULL, NULL),
    (:y, 'P02', '研究發展', 1, NULL, NULL, NULL),
    (:y, 'P09', '停辦計畫', 1, NULL, 'Y', '2000/01/01'),
    (:y - 1, 'P01', '一般行政', 1, NULL, NULL, NULL),
    (:y - 1, 'P0101', '行政管理', 2, NULL, NULL, NULL),
    (:y - 1, 'P02', '研究發展', 1, NULL, NULL, NULL);
INSERT INTO codOutlayCode VALUES
    (:y, '51', '業務費', 1, NULL, NULL, NULL),
    (:y, '5101', '辦公費', 2, NULL, NULL, NULL),
    (:y, '5102', '旅運費', 2, NULL, NULL, NULL),
    (:y, '52', '設備費', 1, NULL, NULL, NULL),
    (:y - 1, '51', '業務費', 1, NULL, NULL, NULL),
    (:y - 1, '5101', '辦公費', 2, NULL, NULL, NULL),
    (:y - 1, '52', '設備費', 1, NULL, NULL, NULL);
INSERT INTO codPlanOutlay VALUES
    (:y, 'P0101', '5101'), (:y, 'P0101', '5102'), (:y, 'P02', '52'),
    (:y - 1, 'P01', '5101'), (:y - 1, 'P02', '52');
INSERT INTO sysMenu VALUES ('FrmActAccSubjectKind', '會計科目類別設定'), ('FrmUnPassData', '未審核傳票查詢');
