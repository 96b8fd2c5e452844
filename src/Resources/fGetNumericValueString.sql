CREATE FUNCTION [dbo].[fGetNumericValueString] (@Value NVARCHAR(4000))
RETURNS NVARCHAR(18)
AS
BEGIN
	-- The control number when it is 1 to 18 digits, else '0', so convert(numeric(18,0), ...) never fails.
	RETURN (CASE WHEN LTRIM(RTRIM(@Value)) NOT LIKE '%[^0-9]%' AND LEN(LTRIM(RTRIM(@Value))) BETWEEN 1 AND 18 THEN LTRIM(RTRIM(@Value)) ELSE '0' END)
END
