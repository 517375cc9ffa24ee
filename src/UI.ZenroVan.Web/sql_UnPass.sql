SELECT U.acmYear AS 年度, U.acmNo AS 傳票號碼, U.acmKind AS 傳票種類, U.acmWordNum AS 字號,
       U.acmWorkUnitNo AS 承辦單位, U.acmWorkUserNo AS 承辦人, U.acvBgtSourceCode AS 預算來源,
       U.acvAccKind AS 會計科目類別, U.acvBgtDepCode AS 預算單位, U.acvPlanCode AS 計畫,
       U.acvOutlayCode AS 用途別, U.acvOutlayYear AS 用途別年度, U.acmMoney AS 傳票金額,
       U.acvAdjustMoney AS 調整金額, U.acmMemo AS 摘要
FROM (
    SELECT M.acmYear, M.acmNo, M.acmKind, M.acmWordNum, M.acmWorkUnitNo, M.acmWorkUserNo, M.acmMemo, M.acmMoney,
           V.acvBgtSourceCode, V.acvAccKind, V.acvBgtDepCode, V.acvPlanCode, V.acvOutlayCode, V.acvOutlayYear, V.acvAdjustMoney
    FROM actMain M
    JOIN actVisa V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo
    WHERE M.acmYear = @acmYear
      AND ISNULL(M.acmPassFlag, '') <> 'Y'
      AND (@acvBgtSourceCode IS NULL OR V.acvBgtSourceCode = @acvBgtSourceCode)
      AND (@acvAccKind IS NULL OR V.acvAccKind = @acvAccKind)
      AND (@acvBgtDepCode IS NULL OR V.acvBgtDepCode = @acvBgtDepCode)
      AND (@acmWorkUnitNo IS NULL OR M.acmWorkUnitNo = @acmWorkUnitNo)
      AND (@acmWordNum IS NULL OR M.acmWordNum LIKE '%' + @acmWordNum + '%')
      AND (@acmWorkUserNo IS NULL OR M.acmWorkUserNo = @acmWorkUserNo)
      AND (@acvPlanCode IS NULL OR V.acvPlanCode LIKE @acvPlanCode + '%')
      AND (@acvOutlayCode IS NULL OR V.acvOutlayCode LIKE @acvOutlayCode + '%')
      AND (@acmMemo IS NULL OR M.acmMemo LIKE '%' + @acmMemo + '%')
      AND (@DataKind IS NULL OR M.acmKind = @DataKind)
) U
WHERE 1 = 1
