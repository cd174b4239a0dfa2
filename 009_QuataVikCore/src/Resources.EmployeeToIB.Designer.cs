namespace QuataVik.Core {
    /// <summary>
    ///   Класс ресурса со строгой типизацией для поиска локализованных строк и пр.
    /// </summary>
    public partial class Resources {
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сотрудник.
        /// </summary>
        public static string Employee {
            get {
                return ResourceManager.GetString("Employee", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сотрудники.
        /// </summary>
        public static string Employees {
            get {
                return ResourceManager.GetString("Employees", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для контрагента партнера в справочнике 
        ///{0}
        ///должен быть задан код.
        /// </summary>
        public static string EmptyActorIDForPartner {
            get {
                return ResourceManager.GetString("EmptyActorIDForPartner", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Не указан комплект..
        /// </summary>
        public static string EmptyComplect {
            get {
                return ResourceManager.GetString("EmptyComplect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на У документа &quot;{0}&quot;, дата &quot;{1}&quot;, не заполнено поле &quot;Поставщик&quot;..
        /// </summary>
        public static string EmptySupplier {
            get {
                return ResourceManager.GetString("EmptySupplier", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Включить.
        /// </summary>
        public static string Enable {
            get {
                return ResourceManager.GetString("Enable", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Кодировать формулы.
        /// </summary>
        public static string EncodeFormulas {
            get {
                return ResourceManager.GetString("EncodeFormulas", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Кодировать название файла..
        /// </summary>
        public static string EncodeTitle {
            get {
                return ResourceManager.GetString("EncodeTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Преобразование dest байтовой последовательности src в кодировке {0} в строковый тип размером {1} Unicode символов не поддерживается. Использование Encoding.{2} должно решить эту проблему..
        /// </summary>
        public static string Encoding_ConversionOverflowBytes {
            get {
                return ResourceManager.GetString("Encoding_ConversionOverflowBytes", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Преобразование dest последовательности {0} Unicode символов в буфер указанного размера превысит допустимый размер буфера в {1} байт. Использование Encoding.{2} должно решить эту проблему..
        /// </summary>
        public static string Encoding_ConversionOverflowChars {
            get {
                return ResourceManager.GetString("Encoding_ConversionOverflowChars", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Кодировке {0} не присущи символы, соответствующие некоторым Unicode символам. Некоторые символы могут быть потеряны в процессе преобразования. Использование Encoding.{1} должно решить эту проблему..
        /// </summary>
        public static string Encoding_InvalidCharacters {
            get {
                return ResourceManager.GetString("Encoding_InvalidCharacters", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Успешное кодирование..
        /// </summary>
        public static string EncodingOK {
            get {
                return ResourceManager.GetString("EncodingOK", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Конец прошлого года.
        /// </summary>
        public static string EndOfLastYear {
            get {
                return ResourceManager.GetString("EndOfLastYear", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Конец периода.
        /// </summary>
        public static string EndOfPeriod {
            get {
                return ResourceManager.GetString("EndOfPeriod", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Конец.
        /// </summary>
        public static string EndOfPeriodShort {
            get {
                return ResourceManager.GetString("EndOfPeriodShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Конец года.
        /// </summary>
        public static string EndOfYear {
            get {
                return ResourceManager.GetString("EndOfYear", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Конец комментария.
        /// </summary>
        public static string EndRem {
            get {
                return ResourceManager.GetString("EndRem", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Английский.
        /// </summary>
        public static string English {
            get {
                return ResourceManager.GetString("English", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Укажите наименование товара..
        /// </summary>
        public static string EnterProductName {
            get {
                return ResourceManager.GetString("EnterProductName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Удаленные проводки.
        /// </summary>
        public static string EntriesDeleted {
            get {
                return ResourceManager.GetString("EntriesDeleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ручные проводки.
        /// </summary>
        public static string EntriesManual {
            get {
                return ResourceManager.GetString("EntriesManual", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Проводки системных и черновых документов.
        /// </summary>
        public static string EntriesSystemAndDraft {
            get {
                return ResourceManager.GetString("EntriesSystemAndDraft", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на % сбора за загрязнение окружающей среды.
        /// </summary>
        public static string EnvFeePercent {
            get {
                return ResourceManager.GetString("EnvFeePercent", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сумма сбора за загрязнение окружающей среды.
        /// </summary>
        public static string EnvFeeSumma {
            get {
                return ResourceManager.GetString("EnvFeeSumma", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Плательщик сбора за загрязнение окружающей среды.
        /// </summary>
        public static string EnvironmentalFeePayer {
            get {
                return ResourceManager.GetString("EnvironmentalFeePayer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Невозможно выполнить для документов AEB. AEB Client-Bank не установлен.
        /// </summary>
        public static string ErrAEBClientBankNotInstall {
            get {
                return ResourceManager.GetString("ErrAEBClientBankNotInstall", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Невозможно выполнить для документа, который в состоянии &quot;Удалён&quot;..
        /// </summary>
        public static string ErrBaseDocDeletedState {
            get {
                return ResourceManager.GetString("ErrBaseDocDeletedState", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Элемент справочника не может быть своим родителем..
        /// </summary>
        public static string ErrChildasParent {
            get {
                return ResourceManager.GetString("ErrChildasParent", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Невозможно выполнить с документами по банку {0}. Соответствующий Client-Bank не установлен.
        /// </summary>
        public static string ErrClientBankNotInstall {
            get {
                return ResourceManager.GetString("ErrClientBankNotInstall", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на {0} не принадлежит выбранному временному периоду..
        /// </summary>
        public static string ErrDateIsNotInPeriod {
            get {
                return ResourceManager.GetString("ErrDateIsNotInPeriod", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для пользователя {0} установлен регламентный временный интервал ({1} : {2}), в который запрещено выполнять действия с документами.
        ///.
        /// </summary>
        public static string ErrDateNotInUserPeriod {
            get {
                return ResourceManager.GetString("ErrDateNotInUserPeriod", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Название базы данных не может содержать точку.
        /// </summary>
        public static string ErrDBNameContainsDot {
            get {
                return ResourceManager.GetString("ErrDBNameContainsDot", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Невозможно выполнить удаление, так как для элемента справочника существуют дочерние элементы..
        /// </summary>
        public static string ErrDeleteChildrenExist {
            get {
                return ResourceManager.GetString("ErrDeleteChildrenExist", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на В справочнике банков имеются р/с банка, который Вы хотели бы удалить..
        /// </summary>
        public static string ErrExistSettlAccByBank {
            get {
                return ResourceManager.GetString("ErrExistSettlAccByBank", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл {0} не существует..
        /// </summary>
        public static string ErrFileIsntExists {
            get {
                return ResourceManager.GetString("ErrFileIsntExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Неверный серийный номер для работы с базами данных..
        /// </summary>
        public static string ErrInvalidSNforDatabases {
            get {
                return ResourceManager.GetString("ErrInvalidSNforDatabases", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Неверный серийный номер для работы с документами. Документы не подписываются во избежание их ошибочной модификации. При этом загрузка документов не запрещена..
        /// </summary>
        public static string ErrInvalidSNforDocuments {
            get {
                return ResourceManager.GetString("ErrInvalidSNforDocuments", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на SQL сервер не поддерживает вложенные транзакции..
        /// </summary>
        public static string ErrNestedTrans {
            get {
                return ResourceManager.GetString("ErrNestedTrans", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на В поле безналичная сумма есть ошибки..
        /// </summary>
        public static string ErrNonCashSumField {
            get {
                return ResourceManager.GetString("ErrNonCashSumField", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Количество цифр до десятичной части должно быть: {0}..
        /// </summary>
        public static string ErrNumberOfDigitsBeforeDecimalPart {
            get {
                return ResourceManager.GetString("ErrNumberOfDigitsBeforeDecimalPart", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Версия QuataVik.SqlObjects.dll не соответствует версии бинарного файла программы. Необходимо заново установить программу..
        /// </summary>
        public static string ErrOldSqlObjectsDll {
            get {
                return ResourceManager.GetString("ErrOldSqlObjectsDll", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка подключении к интернет-банку..
        /// </summary>
        public static string ErrorConnectionWithIB {
            get {
                return ResourceManager.GetString("ErrorConnectionWithIB", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка записи.
        /// </summary>
        public static string ErrorInSave {
            get {
                return ResourceManager.GetString("ErrorInSave", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка при проверке обновлений..
        /// </summary>
        public static string ErrorWhileCheckingForUpdates {
            get {
                return ResourceManager.GetString("ErrorWhileCheckingForUpdates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка Word.
        /// </summary>
        public static string ErrorWord {
            get {
                return ResourceManager.GetString("ErrorWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение префикса после введения кода дочернего элемента отличается от префикса, указанного для родительской группы..
        /// </summary>
        public static string ErrPrefixChildParent {
            get {
                return ResourceManager.GetString("ErrPrefixChildParent", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Извините, но восстановление резервной копии, созданной в версии 2011 и ниже на сервере Azuro, а так же в QuataVik сервис не поддерживается. .
        /// </summary>
        public static string ErrRestoring2011Backup {
            get {
                return ResourceManager.GetString("ErrRestoring2011Backup", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Для восстановления базы данных требуется монопольное использование этой базы..
        /// </summary>
        public static string ErrRestoringMustExclusive {
            get {
                return ResourceManager.GetString("ErrRestoringMustExclusive", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Документ &quot;{0}&quot; может быть создан при загрузке информации об исходящих документах, включенных в реестр документов по бюджету. Установить связь загруженного документа с существующим документом по счету &quot;{1}&quot; за &quot;{2}&quot;?.
        /// </summary>
        public static string EstablishCorrespondenceToExistingDoc {
            get {
                return ResourceManager.GetString("EstablishCorrespondenceToExistingDoc", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт данных для ETL.
        /// </summary>
        public static string ETLExportDefaultValue {
            get {
                return ResourceManager.GetString("ETLExportDefaultValue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортированы.
        /// </summary>
        public static string ETLExported {
            get {
                return ResourceManager.GetString("ETLExported", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в ETL.
        /// </summary>
        public static string ETLState {
            get {
                return ResourceManager.GetString("ETLState", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Состояние экспорта данных для ETL.
        /// </summary>
        public static string ETLStateChange {
            get {
                return ResourceManager.GetString("ETLStateChange", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Состояния экспорта данных для ETL.
        /// </summary>
        public static string ETLStates {
            get {
                return ResourceManager.GetString("ETLStates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Курсы.
        /// </summary>
        public static string ExchangeRate {
            get {
                return ResourceManager.GetString("ExchangeRate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Курсы валют.
        /// </summary>
        public static string ExchangeRates {
            get {
                return ResourceManager.GetString("ExchangeRates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Курсы.
        /// </summary>
        public static string ExchangeRateShort {
            get {
                return ResourceManager.GetString("ExchangeRateShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на {0} - Курсы валют, подлежащие импорту, не найдены за обозначенный период..
        /// </summary>
        public static string ExchangeRatesToImportNotFound {
            get {
                return ResourceManager.GetString("ExchangeRatesToImportNotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сумма акциза.
        /// </summary>
        public static string ExciseSumm {
            get {
                return ResourceManager.GetString("ExciseSumm", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Исключить.
        /// </summary>
        public static string Exclude {
            get {
                return ResourceManager.GetString("Exclude", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Версия исполняемого файла не соответствует версии программного ключа. Вы не сможете использовать программу. Установите последнее обновление или обратитесь в Ваше представительство..
        /// </summary>
        public static string ExeAndKeyVersDifferent {
            get {
                return ResourceManager.GetString("ExeAndKeyVersDifferent", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Выполняется запрос....
        /// </summary>
        public static string ExecutingQuery {
            get {
                return ResourceManager.GetString("ExecutingQuery", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Версия исполняемого файла меньше версии базы данных. Просьба проверить версию Вашей программы..
        /// </summary>
        public static string ExeVersOlderThenDBVers {
            get {
                return ResourceManager.GetString("ExeVersOlderThenDBVers", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Имеется{0}вложение..
        /// </summary>
        public static string ExistAttachment {
            get {
                return ResourceManager.GetString("ExistAttachment", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Имеются документы с указанным контрагентом, расчетными данными и объектами расчетов..
        /// </summary>
        public static string ExistDocumentWithSpecifiedPartner {
            get {
                return ResourceManager.GetString("ExistDocumentWithSpecifiedPartner", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для счетов от покупателя имеются документы в которых не заполнено поле &quot;Покупатель&quot;..
        /// </summary>
        public static string ExistInvoiceForPayWithEmptyBuyer {
            get {
                return ResourceManager.GetString("ExistInvoiceForPayWithEmptyBuyer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для счетов-фактур, по которым заполнен полученный аванс, имеются документы в которых не заполнено поле Покупатель..
        /// </summary>
        public static string ExistInvoiceWithEmptyBuyer {
            get {
                return ResourceManager.GetString("ExistInvoiceWithEmptyBuyer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Имеются заказы или приходы и расходы без поставщика..
        /// </summary>
        public static string ExistPOWithEmptySupplier {
            get {
                return ResourceManager.GetString("ExistPOWithEmptySupplier", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Выбрано несколько правил для одного и того же документа..
        /// </summary>
        public static string ExistsRowsWithMapping {
            get {
                return ResourceManager.GetString("ExistsRowsWithMapping", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Есть строки без кодов, после сохранения они будут удалены..
        /// </summary>
        public static string ExistsRowsWithoutCodeMapping {
            get {
                return ResourceManager.GetString("ExistsRowsWithoutCodeMapping", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Среди выделенных строк есть строки с нулевой суммой..
        /// </summary>
        public static string ExistsRowWithZeroAmountInSelection {
            get {
                return ResourceManager.GetString("ExistsRowWithZeroAmountInSelection", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Выйти из Word.
        /// </summary>
        public static string ExitWord {
            get {
                return ResourceManager.GetString("ExitWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Свернуть / развернуть узлы.
        /// </summary>
        public static string ExpandCollapseNodes {
            get {
                return ResourceManager.GetString("ExpandCollapseNodes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Развернуть группы.
        /// </summary>
        public static string ExpandGroups {
            get {
                return ResourceManager.GetString("ExpandGroups", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Развернуть уровень.
        /// </summary>
        public static string ExpandLevel {
            get {
                return ResourceManager.GetString("ExpandLevel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Развернуть на уровень по ....
        /// </summary>
        public static string ExpandToLevel {
            get {
                return ResourceManager.GetString("ExpandToLevel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Расходы.
        /// </summary>
        public static string Expenses {
            get {
                return ResourceManager.GetString("Expenses", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Открыть папку с файлом.
        /// </summary>
        public static string ExploreFileFolder {
            get {
                return ResourceManager.GetString("ExploreFileFolder", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Windows Explorer.
        /// </summary>
        public static string Explorer {
            get {
                return ResourceManager.GetString("Explorer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Перенести данные.
        /// </summary>
        public static string Export {
            get {
                return ResourceManager.GetString("Export", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт документа в файл xml.
        /// </summary>
        public static string ExportAccDocToXML_For_e_Invoicing {
            get {
                return ResourceManager.GetString("ExportAccDocToXML_For_e_Invoicing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Интерпретация заголовка в экспортируемом файле.
        /// </summary>
        public static string ExportCaptionInterpretation {
            get {
                return ResourceManager.GetString("ExportCaptionInterpretation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт файла.
        /// </summary>
        public static string ExportData {
            get {
                return ResourceManager.GetString("ExportData", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт скидок.
        /// </summary>
        public static string ExportDiscount {
            get {
                return ResourceManager.GetString("ExportDiscount", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировано.
        /// </summary>
        public static string Exported {
            get {
                return ResourceManager.GetString("Exported", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировано в b2b.
        /// </summary>
        public static string ExportedTob2b {
            get {
                return ResourceManager.GetString("ExportedTob2b", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировано в банк.
        /// </summary>
        public static string ExportedToBank {
            get {
                return ResourceManager.GetString("ExportedToBank", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировано в XML.
        /// </summary>
        public static string ExportedToXML {
            get {
                return ResourceManager.GetString("ExportedToXML", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт файла.
        /// </summary>
        public static string ExportFile {
            get {
                return ResourceManager.GetString("ExportFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экпортировать отмеченные или выделенные файлы.
        /// </summary>
        public static string ExportFileSelection {
            get {
                return ResourceManager.GetString("ExportFileSelection", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт счета-фактуры в файл xml.
        /// </summary>
        public static string ExportInvoiceToXML_For_e_Invoicing {
            get {
                return ResourceManager.GetString("ExportInvoiceToXML_For_e_Invoicing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт перемещений в файл xml.
        /// </summary>
        public static string ExportMTMovesToXml {
            get {
                return ResourceManager.GetString("ExportMTMovesToXml", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт успешно завершен.
        /// </summary>
        public static string ExportOk {
            get {
                return ResourceManager.GetString("ExportOk", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт отчета.
        /// </summary>
        public static string ExportReport {
            get {
                return ResourceManager.GetString("ExportReport", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт отчетов.
        /// </summary>
        public static string ExportReports {
            get {
                return ResourceManager.GetString("ExportReports", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировать в.
        /// </summary>
        public static string ExportTo {
            get {
                return ResourceManager.GetString("ExportTo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в B2B.
        /// </summary>
        public static string ExportToB2B {
            get {
                return ResourceManager.GetString("ExportToB2B", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в B2B завершен.
        /// </summary>
        public static string ExportToB2BCompleted {
            get {
                return ResourceManager.GetString("ExportToB2BCompleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировать в банк.
        /// </summary>
        public static string ExportToBank {
            get {
                return ResourceManager.GetString("ExportToBank", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировать в DropBox.
        /// </summary>
        public static string ExportToDropBox {
            get {
                return ResourceManager.GetString("ExportToDropBox", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировать в Excel.
        /// </summary>
        public static string ExportToExcel {
            get {
                return ResourceManager.GetString("ExportToExcel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в MT103 следует выполнить только для документов со способом оплаты SWIFT..
        /// </summary>
        public static string ExportToSWIFT_MT103 {
            get {
                return ResourceManager.GetString("ExportToSWIFT_MT103", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспортировать в Word.
        /// </summary>
        public static string ExportToWord {
            get {
                return ResourceManager.GetString("ExportToWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в XML.
        /// </summary>
        public static string ExportToXML {
            get {
                return ResourceManager.GetString("ExportToXML", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в XML счетов.
        /// </summary>
        public static string ExportToXmlInvoices {
            get {
                return ResourceManager.GetString("ExportToXmlInvoices", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в XML документа-перечня платежей в формате Аккаунтинг - Банк.
        /// </summary>
        public static string ExportXMLPassPayToIBankFormat {
            get {
                return ResourceManager.GetString("ExportXMLPassPayToIBankFormat", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Экспорт в XML счетов в формате Аккаунтинг - Банк.
        /// </summary>
        public static string ExportXMLToIBankFormat {
            get {
                return ResourceManager.GetString("ExportXMLToIBankFormat", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Спецификация расходов.
        /// </summary>
        public static string ExpSpecification {
            get {
                return ResourceManager.GetString("ExpSpecification", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сумма расходов.
        /// </summary>
        public static string ExpSumm {
            get {
                return ResourceManager.GetString("ExpSumm", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Расширенный.
        /// </summary>
        public static string Extended {
            get {
                return ResourceManager.GetString("Extended", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Расширение.
        /// </summary>
        public static string Extensions {
            get {
                return ResourceManager.GetString("Extensions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Групповое редактирование.
        /// </summary>
        public static string ExtensionsFieldsGroupEdit {
            get {
                return ResourceManager.GetString("ExtensionsFieldsGroupEdit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Дополнительные поля успешно импортированы.
        /// </summary>
        public static string ExtensionsSuccessfullyImported {
            get {
                return ResourceManager.GetString("ExtensionsSuccessfullyImported", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Банк-экстерн.
        /// </summary>
        public static string ExternalBankCaption {
            get {
                return ResourceManager.GetString("ExternalBankCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Новый код.
        /// </summary>
        public static string ExternalCode {
            get {
                return ResourceManager.GetString("ExternalCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Новое наименование.
        /// </summary>
        public static string ExternalName {
            get {
                return ResourceManager.GetString("ExternalName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Внешняя единица измерения.
        /// </summary>
        public static string ExternalUnit {
            get {
                return ResourceManager.GetString("ExternalUnit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на архив распакован на сервере банка..
        /// </summary>
        public static string ExtractingArchive {
            get {
                return ResourceManager.GetString("ExtractingArchive", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Лицо.
        /// </summary>
        public static string Face {
            get {
                return ResourceManager.GetString("Face", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ключ для продолжения работы не пройдет проверку. Подтвердите переход на демо-версию, продолжить работу?.
        /// </summary>
        public static string FailedFindKeyConfirmTransitionToDemo {
            get {
                return ResourceManager.GetString("FailedFindKeyConfirmTransitionToDemo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Цена в ин.вал.
        /// </summary>
        public static string FCPrice {
            get {
                return ResourceManager.GetString("FCPrice", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сумма в ин.вал.
        /// </summary>
        public static string FCSumma {
            get {
                return ResourceManager.GetString("FCSumma", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Февраль.
        /// </summary>
        public static string February {
            get {
                return ResourceManager.GetString("February", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Поле &quot;{0}&quot; содержит недопустимый символ..
        /// </summary>
        public static string FieldContainInvalidSymbol {
            get {
                return ResourceManager.GetString("FieldContainInvalidSymbol", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot; не должно быть пустым..
        /// </summary>
        public static string FieldIsEmpty {
            get {
                return ResourceManager.GetString("FieldIsEmpty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение одного из полей не должно быть пустым..
        /// </summary>
        public static string FieldIsEmptyWithoutName {
            get {
                return ResourceManager.GetString("FieldIsEmptyWithoutName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Поле &quot;{0}&quot; только для чтения..
        /// </summary>
        public static string FieldIsReadOnly {
            get {
                return ResourceManager.GetString("FieldIsReadOnly", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Длина поля &quot;{0}&quot; должна быть не более {1}..
        /// </summary>
        public static string FieldLengthExceeded {
            get {
                return ResourceManager.GetString("FieldLengthExceeded", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Длина поля &quot;{0}&quot; должна быть равна {1}..
        /// </summary>
        public static string FieldLengthMustBeEqualTo {
            get {
                return ResourceManager.GetString("FieldLengthMustBeEqualTo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Точность поля &quot;{0}&quot; должна быть не более {1}..
        /// </summary>
        public static string FieldPrecisionExceeded {
            get {
                return ResourceManager.GetString("FieldPrecisionExceeded", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot;содержит недопустимые символы..
        /// </summary>
        public static string FieldValueContainsIncorrectSymbols {
            get {
                return ResourceManager.GetString("FieldValueContainsIncorrectSymbols", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot; может содержать информацию только о дате.
        /// </summary>
        public static string FieldValueContainsTime {
            get {
                return ResourceManager.GetString("FieldValueContainsTime", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot; должно быть больше 0..
        /// </summary>
        public static string FieldValueGraterZero {
            get {
                return ResourceManager.GetString("FieldValueGraterZero", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot; не может быть отрицательным..
        /// </summary>
        public static string FieldValueNegative {
            get {
                return ResourceManager.GetString("FieldValueNegative", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Значение поля &quot;{0}&quot; не соответствует формату..
        /// </summary>
        public static string FieldValueNotMatchFormat {
            get {
                return ResourceManager.GetString("FieldValueNotMatchFormat", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл.
        /// </summary>
        public static string File {
            get {
                return ResourceManager.GetString("File", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл&gt;&gt;Сохранить как.
        /// </summary>
        public static string FileaAllSaveAs {
            get {
                return ResourceManager.GetString("FileaAllSaveAs", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл &quot;{0}&quot; уже существует. Вы хотите заменить его?.
        /// </summary>
        public static string FileAlreadyExists {
            get {
                return ResourceManager.GetString("FileAlreadyExists", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл &quot;{0}&quot; не существует..
        /// </summary>
        public static string FileDoesNotExist {
            get {
                return ResourceManager.GetString("FileDoesNotExist", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Выгрузка файла.
        /// </summary>
        public static string FileExport {
            get {
                return ResourceManager.GetString("FileExport", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл&gt;&gt;Создать.
        /// </summary>
        public static string FileNew {
            get {
                return ResourceManager.GetString("FileNew", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файлы.
        /// </summary>
        public static string Files {
            get {
                return ResourceManager.GetString("Files", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файл&gt;&gt;Сохранить как....
        /// </summary>
        public static string FileSaveAs {
            get {
                return ResourceManager.GetString("FileSaveAs", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Файлы из DropBox.
        /// </summary>
        public static string FilesFromDropBox {
            get {
                return ResourceManager.GetString("FilesFromDropBox", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Заполнить штриходы из базы Средневзвешенного..
        /// </summary>
        public static string FillBarCode {
            get {
                return ResourceManager.GetString("FillBarCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Заполнить коды.
        /// </summary>
        public static string FillCodes {
            get {
                return ResourceManager.GetString("FillCodes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Заполнить общие атрибуты из базы &quot;Средневзвешенного&quot;  по штрих-коду.
        /// </summary>
        public static string FillProductInfoFromb2bByBarCode {
            get {
                return ResourceManager.GetString("FillProductInfoFromb2bByBarCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Заполнить общие атрибуты из базы &quot;Средневзвешенного&quot; по коду EAN13 (от 8 цифр).
        /// </summary>
        public static string FillProductInfoFromb2bByEAN {
            get {
                return ResourceManager.GetString("FillProductInfoFromb2bByEAN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Заполнить общие атрибуты из базы &quot;Средневзвешенного&quot; по наименованию..
        /// </summary>
        public static string FillProductInfoFromb2bByName {
            get {
                return ResourceManager.GetString("FillProductInfoFromb2bByName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отбор.
        /// </summary>
        public static string Filter {
            get {
                return ResourceManager.GetString("Filter", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отбор по.
        /// </summary>
        public static string FilterBy {
            get {
                return ResourceManager.GetString("FilterBy", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отбор по текущему значению.
        /// </summary>
        public static string FilterByCurrentValue {
            get {
                return ResourceManager.GetString("FilterByCurrentValue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Условие фильтра.
        /// </summary>
        public static string FilterCondition {
            get {
                return ResourceManager.GetString("FilterCondition", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отбор.
        /// </summary>
        public static string Filtering {
            get {
                return ResourceManager.GetString("Filtering", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Мод &quot;Excel&quot;.
        /// </summary>
        public static string FilterPopupModeExcel {
            get {
                return ResourceManager.GetString("FilterPopupModeExcel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отбор по выделенному.
        /// </summary>
        public static string FilterSelected {
            get {
                return ResourceManager.GetString("FilterSelected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Условие отбора строк.
        /// </summary>
        public static string FilterString {
            get {
                return ResourceManager.GetString("FilterString", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Найти....
        /// </summary>
        public static string Find {
            get {
                return ResourceManager.GetString("Find", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Найти по ИНН.
        /// </summary>
        public static string FindActorByTIN {
            get {
                return ResourceManager.GetString("FindActorByTIN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Найти в сводном средневзвешенном по штриходу.
        /// </summary>
        public static string FindeInUnitedProducts {
            get {
                return ResourceManager.GetString("FindeInUnitedProducts", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Найти следующее.
        /// </summary>
        public static string FindNext {
            get {
                return ResourceManager.GetString("FindNext", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Найти предыдущее.
        /// </summary>
        public static string FindPrevious {
            get {
                return ResourceManager.GetString("FindPrevious", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Выделить найденное.
        /// </summary>
        public static string FindSelect {
            get {
                return ResourceManager.GetString("FindSelect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Только слово целиком.
        /// </summary>
        public static string FindWholeWord {
            get {
                return ResourceManager.GetString("FindWholeWord", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на ФИО.
        /// </summary>
        public static string FIO {
            get {
                return ResourceManager.GetString("FIO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на ФИО.
        /// </summary>
        public static string FIOShort {
            get {
                return ResourceManager.GetString("FIOShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отменяет действия с первой порцией данных из базы &quot;Средневзвешенного&quot;..
        /// </summary>
        public static string FirstChunkFromUnitedProducts {
            get {
                return ResourceManager.GetString("FirstChunkFromUnitedProducts", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Размещать не более чем на 1 странице в ширину.
        /// </summary>
        public static string FitToPage {
            get {
                return ResourceManager.GetString("FitToPage", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Фиксированное.
        /// </summary>
        public static string Fixed {
            get {
                return ResourceManager.GetString("Fixed", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Вид &quot;Папка&quot;.
        /// </summary>
        public static string FolderView {
            get {
                return ResourceManager.GetString("FolderView", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Шрифты.
        /// </summary>
        public static string Fonts {
            get {
                return ResourceManager.GetString("Fonts", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Шрифты и цвета.
        /// </summary>
        public static string Fonts_And_Colors {
            get {
                return ResourceManager.GetString("Fonts_And_Colors", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Шрифты интерфейса.
        /// </summary>
        public static string Fonts_Interface {
            get {
                return ResourceManager.GetString("Fonts_Interface", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для выполнения действия необходимо записать документ..
        /// </summary>
        public static string ForActionMustSaveDoc {
            get {
                return ResourceManager.GetString("ForActionMustSaveDoc", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Перенести данные в DWH.
        /// </summary>
        public static string ForETLExport {
            get {
                return ResourceManager.GetString("ForETLExport", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Формула.
        /// </summary>
        public static string Formula {
            get {
                return ResourceManager.GetString("Formula", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Формулы.
        /// </summary>
        public static string Formulas {
            get {
                return ResourceManager.GetString("Formulas", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для отправки.
        /// </summary>
        public static string ForSend {
            get {
                return ResourceManager.GetString("ForSend", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для подписанной отправки необходимо выбрать сертификат текущего пользователя..
        /// </summary>
        public static string ForSignedSendingMustSelectCert {
            get {
                return ResourceManager.GetString("ForSignedSendingMustSelectCert", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Для обновления необходимо обновить сертификаты..
        /// </summary>
        public static string ForUpdateMustUpdateKey {
            get {
                return ResourceManager.GetString("ForUpdateMustUpdateKey", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Дробная часть.
        /// </summary>
        public static string Fraction {
            get {
                return ResourceManager.GetString("Fraction", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на От буфера обмена (покупателя).
        /// </summary>
        public static string FromBuyer {
            get {
                return ResourceManager.GetString("FromBuyer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на От буфера обмена (поставщика).
        /// </summary>
        public static string FromSupplier {
            get {
                return ResourceManager.GetString("FromSupplier", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на ФИО.
        /// </summary>
        public static string FullCaption {
            get {
                return ResourceManager.GetString("FullCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Полное наименование.
        /// </summary>
        public static string FullName {
            get {
                return ResourceManager.GetString("FullName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Полное наименование из справочника.
        /// </summary>
        public static string FullNameFromDirectory {
            get {
                return ResourceManager.GetString("FullNameFromDirectory", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Общий.
        /// </summary>
        public static string General {
            get {
                return ResourceManager.GetString("General", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Координаты.
        /// </summary>
        public static string GeoCoordinates {
            get {
                return ResourceManager.GetString("GeoCoordinates", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Грузинский.
        /// </summary>
        public static string Georgian {
            get {
                return ResourceManager.GetString("Georgian", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Среднее.
        /// </summary>
        public static string GridSummaryAvg {
            get {
                return ResourceManager.GetString("GridSummaryAvg", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Колич.
        /// </summary>
        public static string GridSummaryCount {
            get {
                return ResourceManager.GetString("GridSummaryCount", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Максимум.
        /// </summary>
        public static string GridSummaryMax {
            get {
                return ResourceManager.GetString("GridSummaryMax", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Минимум.
        /// </summary>
        public static string GridSummaryMin {
            get {
                return ResourceManager.GetString("GridSummaryMin", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группы.
        /// </summary>
        public static string Group {
            get {
                return ResourceManager.GetString("Group", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировать по 1....
        /// </summary>
        public static string GroupBy1 {
            get {
                return ResourceManager.GetString("GroupBy1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировать по 2....
        /// </summary>
        public static string GroupBy2 {
            get {
                return ResourceManager.GetString("GroupBy2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировать по полям.
        /// </summary>
        public static string GroupByColumns {
            get {
                return ResourceManager.GetString("GroupByColumns", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Групповое редактирование.
        /// </summary>
        public static string GroupEditing {
            get {
                return ResourceManager.GetString("GroupEditing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибки группового редактирования.
        /// </summary>
        public static string GroupEditingErrorsCaption {
            get {
                return ResourceManager.GetString("GroupEditingErrorsCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировка.
        /// </summary>
        public static string Grouping {
            get {
                return ResourceManager.GetString("Grouping", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировка уровень.
        /// </summary>
        public static string GroupLevel {
            get {
                return ResourceManager.GetString("GroupLevel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Имя группы.
        /// </summary>
        public static string GroupName {
            get {
                return ResourceManager.GetString("GroupName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Панель группировки.
        /// </summary>
        public static string GroupPanel {
            get {
                return ResourceManager.GetString("GroupPanel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Коды групп.
        /// </summary>
        public static string GroupsCode {
            get {
                return ResourceManager.GetString("GroupsCode", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Среднее по группе.
        /// </summary>
        public static string GrpColGroupAvg {
            get {
                return ResourceManager.GetString("GrpColGroupAvg", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировать по.
        /// </summary>
        public static string GrpColGroupBy {
            get {
                return ResourceManager.GetString("GrpColGroupBy", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Максимум по группе.
        /// </summary>
        public static string GrpColGroupMax {
            get {
                return ResourceManager.GetString("GrpColGroupMax", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Минимум по группе.
        /// </summary>
        public static string GrpColGroupMin {
            get {
                return ResourceManager.GetString("GrpColGroupMin", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сумма по группе.
        /// </summary>
        public static string GrpColGroupSum {
            get {
                return ResourceManager.GetString("GrpColGroupSum", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Показать кол-во.
        /// </summary>
        public static string GrpDlgShowQTY {
            get {
                return ResourceManager.GetString("GrpDlgShowQTY", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Группировка.
        /// </summary>
        public static string GrpDlgText {
            get {
                return ResourceManager.GetString("GrpDlgText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Кол-во.
        /// </summary>
        public static string GrpQTY {
            get {
                return ResourceManager.GetString("GrpQTY", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Показать кол-во в заголовке группы.
        /// </summary>
        public static string GrpShowQty {
            get {
                return ResourceManager.GetString("GrpShowQty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на GUID пуст..
        /// </summary>
        public static string GUIDisEmpty {
            get {
                return ResourceManager.GetString("GUIDisEmpty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Цифровая подпись.
        /// </summary>
        public static string HardwareKey {
            get {
                return ResourceManager.GetString("HardwareKey", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Имеет дополнения.
        /// </summary>
        public static string HasExtension {
            get {
                return ResourceManager.GetString("HasExtension", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на р/с.
        /// </summary>
        public static string HeaderAccountInBank {
            get {
                return ResourceManager.GetString("HeaderAccountInBank", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Документация.
        /// </summary>
        public static string Help {
            get {
                return ResourceManager.GetString("Help", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на История .
        /// </summary>
        public static string History {
            get {
                return ResourceManager.GetString("History", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Домой.
        /// </summary>
        public static string Home {
            get {
                return ResourceManager.GetString("Home", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Панель с кнопками Сохранить и пр..
        /// </summary>
        public static string HomePanel {
            get {
                return ResourceManager.GetString("HomePanel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Быттовые и хозяйственные товары.
        /// </summary>
        public static string HouseholdAndGrocery {
            get {
                return ResourceManager.GetString("HouseholdAndGrocery", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Доступ с сервера интернет банка запрещен..
        /// </summary>
        public static string IBAccessDenied {
            get {
                return ResourceManager.GetString("IBAccessDenied", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на IBAN.
        /// </summary>
        public static string IBANCODE {
            get {
                return ResourceManager.GetString("IBANCODE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Код для IBAN кода не пройдет проверку..
        /// </summary>
        public static string IBCodeInPayerAccNotValid {
            get {
                return ResourceManager.GetString("IBCodeInPayerAccNotValid", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на При подключении к интернет-банку произошла ошибка связи. Проверьте настройки соединения..
        /// </summary>
        public static string IBCommunicationErrors {
            get {
                return ResourceManager.GetString("IBCommunicationErrors", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка подключения к базе данных интернет-банка..
        /// </summary>
        public static string IBConnectionFailedUnknownErrors {
            get {
                return ResourceManager.GetString("IBConnectionFailedUnknownErrors", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Кредит.
        /// </summary>
        public static string IBCreditAcc {
            get {
                return ResourceManager.GetString("IBCreditAcc", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Дебет.
        /// </summary>
        public static string IBDebetAcc {
            get {
                return ResourceManager.GetString("IBDebetAcc", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Сервер интернет-банка не найден..
        /// </summary>
        public static string IBEndpointNotFound {
            get {
                return ResourceManager.GetString("IBEndpointNotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на В выбранном интернет-банке имеются проведенные транзакции между {0} и {1}. Проводки, соответствующие этим транзакциям, будут удалены, что является необратимой операцией.
        ///.
        /// </summary>
        public static string IBExistsImportedTransaction {
            get {
                return ResourceManager.GetString("IBExistsImportedTransaction", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Обработка импортированной транзакции..
        /// </summary>
        public static string IBImportedTransactionProcessing {
            get {
                return ResourceManager.GetString("IBImportedTransactionProcessing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Транзакции из банка.
        /// </summary>
        public static string IBImportedTransactions {
            get {
                return ResourceManager.GetString("IBImportedTransactions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Транзакции.
        /// </summary>
        public static string IBImportedTransactionsShort {
            get {
                return ResourceManager.GetString("IBImportedTransactionsShort", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Импорт транзакций из банка.
        /// </summary>
        public static string IBImportTransactions {
            get {
                return ResourceManager.GetString("IBImportTransactions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Интернет-Банк.
        /// </summary>
        public static string IBLogin {
            get {
                return ResourceManager.GetString("IBLogin", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Вход.
        /// </summary>
        public static string IBLoginButton {
            get {
                return ResourceManager.GetString("IBLoginButton", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Не верно введены имя пользователя или пароль..
        /// </summary>
        public static string IBLoginFailedInvalidUsernamePassword {
            get {
                return ResourceManager.GetString("IBLoginFailedInvalidUsernamePassword", resourceCulture);
            }
        }
    }
}
