using System.Windows.Forms;

namespace OutlookUtils
{
    /// <summary>
    /// Метод-обработчик для фильтрации комбинаций клавиш при нажатии, отпускании и закрытии
    /// списка предлагаемых пользователю контактов
    /// </summary>
    /// <param name="keyArgs">
    /// Аргументы клавиатурного события
    /// </param>
    public delegate void KeyDownHandler(KeyEventArgs keyArgs);

    /// <summary>
    /// Метод-обработчик для замены контрола для которого перехватываются нажатия системных кнопок.
    /// </summary>
    /// <param name="keyArgs">
    /// Аргументы клавиатурного события
    /// </param>
    /// <param name="redirectControl">
    /// Контрол который будет "перехватывать" нажатия
    /// </param>
    public delegate void RedirectKeyHandler(KeyEventArgs keyArgs, ref Control redirectControl);
}
