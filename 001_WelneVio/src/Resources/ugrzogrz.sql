/*Function*/CREATE OR ALTER FUNCTION dbo.ugrzogrz(@ugrz NVARCHAR(255), @ogrz NVARCHAR(255))
RETURNS NVARCHAR(520)
AS
BEGIN
    RETURN CASE WHEN @ogrz IS NULL OR @ogrz = '' OR @ogrz = @ugrz THEN @ugrz ELSE @ugrz + ' - ' + @ogrz END
END
