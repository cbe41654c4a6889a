/*
 * Lists the licences in Flow.Licenses and lets the user open, rename or forget one, with a text
 * filter when the list is long. Each render picks one of three views from the fields: the rename
 * panel when _renombrando is set, the forget confirmation when _olvidando is set, and otherwise
 * the list. Renombrar, PreguntarOlvidar and Cancelar keep at most one of those two fields
 * non-null. The list is filtered through Filtradas and drawn by Virtualize with Fila as the row
 * template. Actions go to Flow: AbrirAsync opens a licence, Renombrar stores the alias, and
 * Olvidar runs through Task.Run while _ocupado blocks repeats.
 */
using Belvevan;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;
using Microsoft.AspNetCore.Components.Web.Virtualization;

namespace SolvaZa.Components.Screens;

public class Licenses : FlowComponent
{
    // Licencia cuyo alias se está editando. Mientras la pantalla muestra
    // el campo en lugar de la lista.
    private LicenseDTO? _renombrando;

    /// <summary>
    /// _olvidando holds the licence waiting for confirmation to be forgotten. _ocupado is true
    /// while Olvidar runs; it disables both confirmation buttons and makes a second click return at
    /// once.
    /// </summary>
    private LicenseDTO? _olvidando;
    private bool _ocupado;

    // Alias nuevo, mientras se escribe.
    private string _alias = "";

    // Filtro de la lista. Sirve cuando hay muchas empresas.
    private string _buscar = "";

    /// <summary>
    /// Sequence ranges are kept apart: header 0–6, rename panel 7–39, forget panel 40–75, list
    /// 76–108, rows in Fila 109–140, footer 141–147. New elements need numbers that do not collide
    /// with these ranges.
    /// </summary>
    protected override void BuildRenderTree(RenderTreeBuilder builder)
    {
        builder.OpenElement(0, "div");
        builder.AddAttribute(1, "class", "cab");
        builder.AddMarkupContent(2, "<span class=\"ico\"><span class=\"material-symbols-rounded i34\">apartment</span></span> ");
        builder.OpenElement(3, "div");
        builder.AddMarkupContent(4, "<h1>¿Cuál abrimos?</h1> ");
        builder.OpenElement(5, "p");
        builder.AddContent(6, Subtitulo);
        builder.CloseElement();
        builder.CloseElement();
        builder.CloseElement();

        // Rename is checked before forget, but the two never coexist because each setter clears
        // the other field.
        if (_renombrando != null)
        {
            // The lambda for Guardar captures this local. A click therefore saves the licence
            // shown in this render, even if the field changes before the event arrives.
            var editada = _renombrando;

            builder.OpenElement(7, "div");
            builder.AddAttribute(8, "class", "contenido");
            builder.OpenElement(9, "div");
            builder.AddAttribute(10, "class", "col");
            builder.OpenElement(11, "div");
            builder.AddAttribute(12, "class", "panel");
            builder.AddMarkupContent(13, "<h2>Cambiar el nombre</h2> ");

            builder.OpenElement(14, "div");
            // With text the class becomes "campo lleno". When the field is empty only "campo "
            // remains.
            builder.AddAttribute(15, "class", "campo " + (_alias.IsNotEmpty() ? "lleno" : ""));
            builder.OpenElement(16, "label");
            builder.AddContent(17, "Nombre de la licencia ");
            builder.AddContent(18, editada.Serie);
            builder.CloseElement();
            builder.AddMarkupContent(19, " ");
            builder.OpenElement(20, "div");
            builder.AddAttribute(21, "class", "val");
            builder.OpenElement(22, "input");
            builder.AddAttribute(23, "placeholder", "Ej: Carpintería Vidal");
            builder.AddAttribute(24, "value", BindConverter.FormatValue(_alias));
            // The binder writes _alias on every keystroke. SetUpdatesAttributeName marks value as
            // the attribute this event changes, so re-renders stay in step with what is typed.
            builder.AddAttribute(25, "oninput", EventCallback.Factory.CreateBinder(this, v => _alias = v, _alias));
            builder.SetUpdatesAttributeName("value");
            builder.CloseElement();
            builder.CloseElement();
            builder.AddMarkupContent(26, " ");
            builder.AddMarkupContent(27, "<div class=\"ayuda\">Es solo para este equipo: en Belvevan la empresa sigue llamándose igual.</div>");
            builder.CloseElement();

            builder.AddMarkupContent(28, " ");
            builder.OpenElement(29, "div");
            builder.AddAttribute(30, "class", "botones");
            builder.OpenElement(31, "button");
            builder.AddAttribute(32, "class", "bot pri");
            builder.AddAttribute(33, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Guardar(editada)));
            builder.AddContent(34, "Guardar");
            builder.CloseElement();
            builder.AddMarkupContent(35, " ");
            builder.OpenElement(36, "button");
            builder.AddAttribute(37, "class", "bot sec");
            builder.AddAttribute(38, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Cancelar));
            builder.AddContent(39, "Cancelar");
            builder.CloseElement();
            builder.CloseElement();

            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            return;
        }

        if (_olvidando != null)
        {
            // This is the same capture as in the rename panel, so Olvidar receives the licence
            // that this confirmation names.
            var olvidada = _olvidando;

            builder.OpenElement(40, "div");
            builder.AddAttribute(41, "class", "contenido");
            builder.OpenElement(42, "div");
            builder.AddAttribute(43, "class", "col");
            builder.OpenElement(44, "div");
            builder.AddAttribute(45, "class", "panel");
            builder.OpenElement(46, "h2");
            builder.AddContent(47, "Olvidar ");
            builder.AddContent(48, olvidada.Label);
            builder.CloseElement();

            builder.AddMarkupContent(49, " ");
            builder.OpenElement(50, "div");
            builder.AddAttribute(51, "class", "aviso err");
            builder.AddMarkupContent(52, "<span class=\"ico material-symbols-rounded i20\">delete_forever</span> ");
            builder.OpenElement(53, "div");
            builder.AddAttribute(54, "class", "cuerpo");
            builder.AddMarkupContent(55, "<span class=\"tit\">Esto borra los datos locales de esta empresa</span> ");
            builder.OpenElement(56, "p");
            builder.AddContent(57, "Se borra la carpeta de datos de ");
            builder.AddContent(58, olvidada.Serie);
            builder.AddContent(59, " en este equipo y su acceso directo del escritorio. Para volver a usarla habrá que iniciar sesión otra vez.");
            builder.CloseElement();
            builder.AddMarkupContent(60, " ");
            builder.AddMarkupContent(61, "<p class=\"nota\">No se toca nada en el servidor: la empresa y sus datos siguen ahí.</p>");
            builder.CloseElement();
            builder.CloseElement();

            builder.AddMarkupContent(62, " ");
            builder.OpenElement(63, "div");
            builder.AddAttribute(64, "class", "botones");
            builder.OpenElement(65, "button");
            builder.AddAttribute(66, "class", "bot peligro");
            builder.AddAttribute(67, "disabled", _ocupado);
            builder.AddAttribute(68, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Olvidar(olvidada)));
            builder.AddContent(69, "Sí, olvidarla en este equipo");
            builder.CloseElement();
            builder.AddMarkupContent(70, " ");
            builder.OpenElement(71, "button");
            builder.AddAttribute(72, "class", "bot sec");
            builder.AddAttribute(73, "disabled", _ocupado);
            builder.AddAttribute(74, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Cancelar));
            builder.AddContent(75, "Cancelar");
            builder.CloseElement();
            builder.CloseElement();

            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            return;
        }

        builder.OpenElement(76, "div");
        builder.AddAttribute(77, "class", "contenido plano lista");

        // The search box only appears with more than six licences. Forgetting one down to six
        // clears the filter (Olvidar), so no hidden text keeps the list filtered.
        if (Flow.Licenses.Count > 6)
        {
            builder.OpenElement(78, "div");
            builder.AddAttribute(79, "class", "campo buscador " + (_buscar.IsNotEmpty() ? "lleno" : ""));
            builder.OpenElement(80, "div");
            builder.AddAttribute(81, "class", "val");
            builder.AddMarkupContent(82, "<span class=\"material-symbols-rounded i16\">search</span> ");
            builder.OpenElement(83, "input");
            builder.AddAttribute(84, "placeholder", "Buscar por nombre o serie");
            builder.AddAttribute(85, "value", BindConverter.FormatValue(_buscar));
            builder.AddAttribute(86, "oninput", EventCallback.Factory.CreateBinder(this, v => _buscar = v, _buscar));
            builder.SetUpdatesAttributeName("value");
            builder.CloseElement();
            // The clear button appears only while there is text. Setting _buscar to "" brings back
            // the full list and removes the button on the next render.
            if (_buscar.IsNotEmpty())
            {
                builder.OpenElement(87, "button");
                builder.AddAttribute(88, "class", "boti");
                builder.AddAttribute(89, "title", "Limpiar");
                builder.AddAttribute(90, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => _buscar = ""));
                builder.AddMarkupContent(91, "<span class=\"material-symbols-rounded i16\">close</span>");
                builder.CloseElement();
            }
            builder.CloseElement();
            builder.CloseElement();
        }

        // Filtradas is computed again here. It is also empty when there is no search text and
        // Flow.Licenses itself is empty.
        if (Filtradas.IsEmpty())
        {
            builder.OpenElement(92, "div");
            builder.AddAttribute(93, "class", "vacio");
            builder.AddMarkupContent(94, "<span class=\"material-symbols-rounded i34 ico\">search_off</span> ");
            builder.AddMarkupContent(95, "<p>No hay ninguna licencia que se llame así.</p> ");
            builder.OpenElement(96, "button");
            builder.AddAttribute(97, "class", "bot sec");
            builder.AddAttribute(98, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => _buscar = ""));
            builder.AddContent(99, "Ver todas");
            builder.CloseElement();
            builder.CloseElement();
        }
        else
        {
            builder.AddMarkupContent(100, "<div class=\"cabl\"><span>Empresa</span> <span>Serie</span> <span></span></div>");
            builder.OpenElement(101, "div");
            builder.AddAttribute(102, "class", "cuerpo");
            builder.OpenElement(103, "div");
            builder.AddAttribute(104, "class", "filas");
            builder.OpenComponent<Virtualize<LicenseDTO>>(105);
            // Virtualize renders only the rows near the visible area. ItemSize of 30 is its
            // estimated row height in pixels, used to size the space for rows not drawn.
            builder.AddAttribute(106, nameof(Virtualize<LicenseDTO>.Items), Filtradas);
            builder.AddAttribute(107, nameof(Virtualize<LicenseDTO>.ItemSize), 30f);
            // The cast turns the Fila method group into the RenderFragment<LicenseDTO> that
            // ChildContent expects. Virtualize calls it once per visible licence.
            builder.AddAttribute(108, nameof(Virtualize<LicenseDTO>.ChildContent), (RenderFragment<LicenseDTO>)Fila);
            builder.CloseComponent();
            builder.CloseElement();
            builder.CloseElement();
        }

        // Numbering resumes at 141 because 109–140 belong to the rows built in Fila.
        builder.OpenElement(141, "div");
        builder.AddAttribute(142, "class", "botones");
        builder.OpenElement(143, "button");
        builder.AddAttribute(144, "class", "bot");
        // Adding a licence sends Flow to the Login screen instead of opening a form here.
        builder.AddAttribute(145, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Flow.Go(ScreenE.Login)));
        builder.AddMarkupContent(146, "<span class=\"material-symbols-rounded i16\">add</span> ");
        builder.AddMarkupContent(147, "<span>Añadir otra licencia</span>");
        builder.CloseElement();
        builder.CloseElement();

        builder.CloseElement();
    }

    // Una fila de la lista: al pulsarla se abre la licencia; los botones de
    // la derecha no propagan el clic a la fila.
    private RenderFragment Fila(LicenseDTO lic) => fila =>
    {
        // Every row reuses the same sequence numbers 109–140. Virtualize renders each row as its
        // own fragment, so they do not clash.
        fila.OpenElement(109, "div");
        fila.AddAttribute(110, "class", "lin");
        fila.AddAttribute(111, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Abrir(lic)));

        fila.OpenElement(112, "span");
        fila.AddAttribute(113, "class", "nom");
        fila.AddMarkupContent(114, "<span class=\"material-symbols-rounded i16 ico\">apartment</span> ");
        fila.OpenElement(115, "span");
        fila.AddAttribute(116, "class", "t");
        fila.AddContent(117, lic.Label);
        fila.CloseElement();
        // The badge appears only on the licence whose EsUltima is true.
        if (lic.EsUltima)
            fila.AddMarkupContent(118, "<span class=\"ult\">la última que abriste</span>");
        fila.CloseElement();

        fila.AddMarkupContent(119, " ");
        fila.OpenElement(120, "span");
        fila.AddAttribute(121, "class", "serie");
        fila.AddContent(122, lic.Serie);
        fila.CloseElement();

        fila.AddMarkupContent(123, " ");
        fila.OpenElement(124, "span");
        fila.AddAttribute(125, "class", "actos");

        fila.OpenElement(126, "button");
        fila.AddAttribute(127, "class", "boti");
        fila.AddAttribute(128, "title", "Cambiar el nombre");
        fila.AddAttribute(129, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Renombrar(lic)));
        fila.AddEventStopPropagationAttribute(130, "onclick", true);
        fila.AddMarkupContent(131, "<span class=\"material-symbols-rounded i16\">edit</span>");
        fila.CloseElement();

        fila.AddMarkupContent(132, " ");
        fila.OpenElement(133, "button");
        fila.AddAttribute(134, "class", "boti malo");
        fila.AddAttribute(135, "title", "Olvidar esta licencia");
        fila.AddAttribute(136, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => PreguntarOlvidar(lic)));
        fila.AddEventStopPropagationAttribute(137, "onclick", true);
        fila.AddMarkupContent(138, "<span class=\"material-symbols-rounded i16\">delete</span>");
        fila.CloseElement();

        fila.AddMarkupContent(139, " ");
        fila.AddMarkupContent(140, "<span class=\"material-symbols-rounded i16 flecha\">chevron_right</span>");
        fila.CloseElement();

        fila.CloseElement();
    };

    /// <summary>
    /// Filtradas returns Flow.Licenses itself when there is no search text, and a new filtered list
    /// otherwise. It is rebuilt on every access, which happens up to three times per render:
    /// Subtitulo, the emptiness check and Items.
    /// </summary>
    private List<LicenseDTO> Filtradas
    {
        get
        {
            if (_buscar.IsEmpty())
                return Flow.Licenses;

            // Every space-separated word must appear, ignoring case, in either Label or Serie. For
            // example, "vidal 12" keeps a licence labelled "Carpintería Vidal" with serie "A12",
            // because "vidal" is in the label and "12" is in the serie. A licence labelled "Vidal"
            // with serie "B34" is dropped. If the text is only spaces and passes the first check,
            // palabras is empty, All returns true, and every licence is kept.
            var palabras = _buscar.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            return Flow.Licenses.Where(l =>
                palabras.All(p =>
                    l.Label.Contains(p, StringComparison.OrdinalIgnoreCase)
                 || l.Serie.Contains(p, StringComparison.OrdinalIgnoreCase))).ToList();
        }
    }

    /// <summary>
    /// With a search that matches 3 of 10 licences, this reads "3 de 10 licencias.". Without a
    /// search it gives the total only.
    /// </summary>
    private string Subtitulo => _buscar.IsNotEmpty()
        ? $"{Filtradas.Count} de {Flow.Licenses.Count} licencias."
        : $"Tienes {Flow.Licenses.Count} licencias guardadas en este equipo.";

    /// <summary>
    /// The task from Flow.AbrirAsync is returned, so the event callback awaits it.
    /// </summary>
    private Task Abrir(LicenseDTO lic) => Flow.AbrirAsync(lic);

    /// <summary>
    /// Clearing _olvidando keeps only one panel active. _alias is preloaded so the field starts
    /// with the current alias instead of the last text typed.
    /// </summary>
    private void Renombrar(LicenseDTO lic)
    {
        _olvidando = null;
        _renombrando = lic;
        _alias = lic.Alias;
    }

    /// <summary>
    /// Clearing _renombrando is needed because the rename panel is checked first and would
    /// otherwise hide this confirmation.
    /// </summary>
    private void PreguntarOlvidar(LicenseDTO lic)
    {
        _renombrando = null;
        _olvidando = lic;
    }

    /// <summary>
    /// Cancelar returns to the list. It leaves _alias and _buscar as they are, so an active filter
    /// survives closing a panel.
    /// </summary>
    private void Cancelar()
    {
        _renombrando = null;
        _olvidando = null;
    }

    /// <summary>
    /// The text in the field is passed as it stands. Cancelar then closes the panel whether or not
    /// the name changed.
    /// </summary>
    private void Guardar(LicenseDTO lic)
    {
        Flow.Renombrar(lic, _alias);
        Cancelar();
    }

    /// <summary>
    /// The early return stops a second click from starting another forget while one is running.
    /// Flow.Olvidar runs through Task.Run, so the caller does not block on it. If it throws,
    /// Cancelar is skipped and the confirmation stays open. The finally block still clears
    /// _ocupado, which enables the buttons again.
    /// </summary>
    private async Task Olvidar(LicenseDTO lic)
    {
        if (_ocupado) return;
        _ocupado = true;
        try
        {
            await Task.Run(() => Flow.Olvidar(lic));
            Cancelar();
            if (Flow.Licenses.Count <= 6) _buscar = "";
        }
        finally
        {
            _ocupado = false;
        }
    }
}
