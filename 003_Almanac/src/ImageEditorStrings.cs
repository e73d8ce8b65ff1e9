/*
 * Supplies the localized captions of the image editor: each language is one pipe-delimited string
 * whose fields follow the order of Keys, and Get turns a language and a key name into one field.
 * The table rows are split once, when the class is initialized, while one language is kept outside
 * the table and split on every request. A language reaches its row either through an explicit
 * mapping or through its numeric enum value, which is clamped so every value lands on some row.
 */
namespace Almanac;

using Newtonsoft.Json.Linq;
using System;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Page = Microsoft.UI.Xaml.Controls.Page;
using Grid = Microsoft.UI.Xaml.Controls.Grid;
using StackPanel = Microsoft.UI.Xaml.Controls.StackPanel;
using TextBlock = Microsoft.UI.Xaml.Controls.TextBlock;
using TextBox = Microsoft.UI.Xaml.Controls.TextBox;
using Button = Microsoft.UI.Xaml.Controls.Button;
using Image = Microsoft.UI.Xaml.Controls.Image;
using Microsoft.UI;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Text;
using System.Linq;
using Windows.Graphics;
using Windows.Graphics.Imaging;
using TranslateX;
using Windows.Storage;
using Windows.Storage.Streams;

internal static class ImageEditorStrings
{
    /// <summary>
    /// A key's position here is its field index in every split string, so a new key needs a field
    /// at the same position in all thirteen rows and in the inline string in Get.
    /// </summary>
    private static readonly string[] Keys =
        ["title", "instruction", "cropMode", "square", "free", "rotateLeft", "rotateRight", "flip", "reset", "processing", "error"];

    /// <summary>
    /// Thirteen rows, indexed 0 to 12 in the order shown; each string splits on '|' into eleven
    /// fields matching Keys, so a '|' inside a caption would shift every later field by one.
    /// </summary>
    private static readonly string[][] Rows =
        new[]
        {
            // mk-MK
            "Обработка на слика|Повлечете ги квадратчињата за големина или влечете внатре за поместување на изборот.|Формат на исечок|Квадрат 1:1|Слободен|Ротирај лево|Ротирај десно|Преврти хоризонтално|Ресетирај избор|Се обработува сликата…|Сликата не може да се обработи.",
            // en-US
            "Image editor|Drag the handles to resize, or drag inside to move the selection.|Crop format|Square 1:1|Free|Rotate left|Rotate right|Flip horizontally|Reset selection|Processing image…|The image could not be processed.",
            // sq-AL
            "Përpunimi i fotos|Tërhiqni dorezat për të ndryshuar madhësinë ose tërhiqni brenda për të lëvizur përzgjedhjen.|Formati i prerjes|Katror 1:1|I lirë|Rrotullo majtas|Rrotullo djathtas|Kthe horizontalisht|Rivendos përzgjedhjen|Fotoja po përpunohet…|Fotoja nuk mund të përpunohet.",
            // tr-TR
            "Görsel düzenleyici|Boyutlandırmak için tutamaçları, seçimi taşımak için iç kısmını sürükleyin.|Kırpma biçimi|Kare 1:1|Serbest|Sola döndür|Sağa döndür|Yatay çevir|Seçimi sıfırla|Görsel işleniyor…|Görsel işlenemedi.",
            // de-DE
            "Bildbearbeitung|Ziehen Sie die Griffe zum Ändern der Größe oder innerhalb der Auswahl zum Verschieben.|Zuschnittformat|Quadrat 1:1|Frei|Nach links drehen|Nach rechts drehen|Horizontal spiegeln|Auswahl zurücksetzen|Bild wird verarbeitet…|Das Bild konnte nicht verarbeitet werden.",
            // it-IT
            "Modifica immagine|Trascina le maniglie per ridimensionare o trascina all’interno per spostare la selezione.|Formato ritaglio|Quadrato 1:1|Libero|Ruota a sinistra|Ruota a destra|Capovolgi orizzontalmente|Reimposta selezione|Elaborazione immagine…|Impossibile elaborare l’immagine.",
            // fr-FR
            "Éditeur d’image|Faites glisser les poignées pour redimensionner ou l’intérieur pour déplacer la sélection.|Format de recadrage|Carré 1:1|Libre|Rotation à gauche|Rotation à droite|Retourner horizontalement|Réinitialiser la sélection|Traitement de l’image…|Impossible de traiter l’image.",
            // ru-RU
            "Редактор изображения|Перетаскивайте маркеры для изменения размера или внутри области для её перемещения.|Формат обрезки|Квадрат 1:1|Свободный|Повернуть влево|Повернуть вправо|Отразить по горизонтали|Сбросить выделение|Обработка изображения…|Не удалось обработать изображение.",
            // es-ES
            "Editor de imagen|Arrastra los controles para cambiar el tamaño o dentro para mover la selección.|Formato de recorte|Cuadrado 1:1|Libre|Girar a la izquierda|Girar a la derecha|Voltear horizontalmente|Restablecer selección|Procesando imagen…|No se pudo procesar la imagen.",
            // sr-Cyrl-RS
            "Обрада слике|Превуците квадратиће за промену величине или унутар избора за померање.|Формат исецања|Квадрат 1:1|Слободно|Ротирај лево|Ротирај десно|Окрени хоризонтално|Ресетуј избор|Обрада слике…|Слика не може да се обради.",
            // el-GR
            "Επεξεργασία εικόνας|Σύρετε τις λαβές για αλλαγή μεγέθους ή μέσα στην επιλογή για μετακίνηση.|Μορφή περικοπής|Τετράγωνο 1:1|Ελεύθερη|Περιστροφή αριστερά|Περιστροφή δεξιά|Οριζόντια αναστροφή|Επαναφορά επιλογής|Επεξεργασία εικόνας…|Δεν ήταν δυνατή η επεξεργασία.",
            // zh-CN
            "图片编辑|拖动控制点调整大小，或拖动选区内部来移动选区。|裁剪格式|正方形 1:1|自由|向左旋转|向右旋转|水平翻转|重置选择|正在处理图片…|无法处理图片。",
            // ar-SA
            "تحرير الصورة|اسحب المقابض لتغيير الحجم أو اسحب داخل التحديد لتحريكه.|تنسيق القص|مربع 1:1|حر|تدوير لليسار|تدوير لليمين|قلب أفقي|إعادة ضبط التحديد|جارٍ معالجة الصورة…|تعذرت معالجة الصورة."
        }.Select(row => row.Split('|')).ToArray();

    /// <summary>
    /// A key missing from Keys makes Array.IndexOf return -1, and indexing with -1 throws
    /// IndexOutOfRangeException, both for the inline language and for the table.
    /// </summary>
    internal static string Get(LanguageX language, string key)
    {
        // This language has no row in the table; its string is split on each call and indexed by
        // the same key positions, so its fields must keep the Keys order too.
        if (language == LanguageX.Romanski)
            return "Editor de imagini|Trageți mânerele pentru redimensionare sau interiorul selecției pentru mutare.|Format decupare|Pătrat 1:1|Liber|Rotire la stânga|Rotire la dreapta|Oglindire orizontală|Resetare selecție|Se procesează imaginea…|Imaginea nu a putut fi procesată."
                .Split('|')[Array.IndexOf(Keys, key)];
        // Three languages are pinned to fixed rows whatever their enum numbers are; every other
        // language uses its enum value directly as a row index, so its row must sit at that
        // position.
        int index = language switch
        {
            LanguageX.Angliski => 1,
            LanguageX.Albanski => 2,
            LanguageX.Turski => 3,
            _ => (int)language
        };
        // The clamp keeps every index inside the table: with 13 rows an index of 20 becomes 12 and
        // -1 becomes 0. For example Albanski with key "flip" gives row 2, field 7.
        return Rows[Math.Clamp(index, 0, Rows.Length - 1)][Array.IndexOf(Keys, key)];
    }
}
