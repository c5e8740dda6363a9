/*
 * Levels within a spreadsheet, from workbook down to a single cell, numbered from 0.
 */
namespace ElveNix.IO
{
    public enum ExcelLocation
    {
        workbook = 0,
        worksheet = 1,
        column = 2,
        row = 3,
        cell = 4
    }
}
