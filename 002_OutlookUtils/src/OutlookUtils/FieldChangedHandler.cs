namespace OutlookUtils
{
    /// <summary>
    /// Обработчик события факта изменения состояния RichEdit поля
    /// </summary>
    /// <param name="e">Объект RichEditField поля по которому произошло изменение состояния контрола</param>
    public delegate void FieldChangedHandler(RichEditField e);
}
