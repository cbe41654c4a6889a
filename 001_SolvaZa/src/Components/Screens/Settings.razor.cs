/*
 * Renders a settings screen with five maintenance actions and a read-only diagnostics panel. The
 * actions are: creating desktop shortcuts, adding an antivirus exclusion through
 * DefenderExclusion, opening the data folder, checking for a newer launcher, and wiping all local
 * data. Each action runs through Ejecutar, which sets _ocupado to disable every action button and
 * clears the previous message. Ejecutar then awaits the action and turns any exception into an
 * error. Actions report their result through Hecho or Fallo, which write _aviso or _error for the
 * banners at the top. Blocking calls are moved off the render thread with Task.Run. The wipe is
 * two-step: PrepararBorrado loads a size summary and opens a confirmation panel, whose button
 * calls Borrar; on success Borrar sends the flow to the login screen.
 */
using System;
using System.Threading.Tasks;
using Belvevan;
using SolvaZa.Core;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components.Screens
{
	public class Settings : FlowComponent
	{
		/// <summary>
		/// Hecho and Fallo each clear the other field, so at most one of _aviso and _error holds
		/// text after an action.
		/// </summary>
		private string _aviso = "";
		private string _error = "";
		/// <summary>
		/// Chooses between the plain wipe button and the confirmation panel. It is set only after
		/// the summary has loaded, and cleared by Cancel or a successful wipe.
		/// </summary>
		private bool _confirmandoBorrado;
		/// <summary>
		/// Guards Ejecutar against overlapping runs and drives the disabled state of every action
		/// button.
		/// </summary>
		private bool _ocupado;

		/// <summary>
		/// Starts as a new instance so the field is never null. PrepararBorrado replaces it before
		/// the confirmation panel is ever shown.
		/// </summary>
		private ResumenDatos _resumen = new ResumenDatos();

		/// <summary>
		/// Loaded once, when the component is constructed. Changes to the settings made while this
		/// screen is open are not seen until a new instance is created.
		/// </summary>
		private AppSettings _ajustes = AppSettings.Load();

		/// <summary>
		/// True only when both configured URLs contain their expected host fragments, compared
		/// case-insensitively. If either one differs, both URL rows turn red and the warning
		/// paragraph appears.
		/// </summary>
		private bool _urlsDeProduccion =>
			_ajustes.UpdateUrl.ContainsIgnoreCase("belvevan.example")
			&& _ajustes.LauncherUpdateBaseUrl.ContainsIgnoreCase("dinaupcdn.example");

		/// <summary>
		/// Environment.ProcessPath can be null, and then the diagnostics row shows "?".
		/// </summary>
		private string _rutaExe = Environment.ProcessPath ?? "?";

		private static string Legible(long bytes) => Mantenimiento.BytesLegibles(bytes);

		/// <summary>
		/// Blazor renders once before this await completes and again afterwards. Until then
		/// _defenderAplicado is null, so the antivirus row shows the not-yet-applied description.
		/// </summary>
		protected override async Task OnInitializedAsync()
		{
			_defenderAplicado = await Task.Run(DefenderExclusion.EstaAplicada);
		}

		/// <summary>
		/// true / false / null (no se ha podido mirar)
		/// </summary>
		private bool? _defenderAplicado;


		// --- Accesos directos -------------------------------------------

		private async Task AccesosDirectos()
		{
			await Ejecutar(async () =>
			{
				// CrearTodos returns the number of shortcuts created, and zero is treated as a
				// failure. For example, 3 produces "3 acceso(s) directo(s) en el escritorio."
				int creados = await Task.Run(Atajos.CrearTodos);

				if (creados == 0)
				{
					Fallo("No se ha podido crear ningún acceso directo.");
					return;
				}

				Hecho($"{creados} acceso(s) directo(s) en el escritorio.");

			});
		}

		// --- Antivirus -----------

		private async Task ExcluirAntivirus()
		{
			await Ejecutar(async () =>
			{
				// The state is queried again after Aplicar, whatever the result, so the row
				// description reflects the real state even after a cancel or a refusal.
				var resultado = await Task.Run(DefenderExclusion.Aplicar);
				_defenderAplicado = await Task.Run(DefenderExclusion.EstaAplicada);

				// Only OK counts as success. CancelaPermisos gets its own message, and every other
				// result falls to the generic refusal message.
				switch (resultado)
				{
					case DefenderExclusion.ResultadoExclusion.OK:
						Hecho("Carpetas de Belvevan excluidas del antivirus.");
						break;
					case DefenderExclusion.ResultadoExclusion.CancelaPermisos:
						Fallo("Se ha cancelado el permiso de Windows, así que no se ha añadido la exclusión.");
						break;
					default:
						Fallo(
							"Windows no ha aceptado la exclusión. "
							+ "Suele pasar con antivirus de terceros o con la protección contra manipulaciones activada.");
						break;
				}
			});
		}



		// --- Carpeta y actualizaciones ----------------------------------

		private async Task AbrirCarpeta()
		{
			// AbrirCarpeta runs synchronously on the current thread. The lambda returns a
			// completed task only to fit Ejecutar's Func<Task> signature.
			await Ejecutar(() =>
			{
				if (Mantenimiento.AbrirCarpeta()) Hecho("Carpeta abierta en el explorador.");
				else Fallo("No se ha podido abrir la carpeta.");
				return Task.CompletedTask;
			});
		}



		private async Task BuscarActualizacion()
		{
			await Ejecutar(async () =>
			{
				// A null result means the server could not be queried.
				var disponible = await SelfUpdate.FetchLatestVersionAsync(_ajustes);
				var instalada = SelfUpdate.VersionInstalada();

				// Three outcomes are possible. A null disponible is a failure. A known installed
				// version at or above disponible means up to date. Anything else, including an
				// unknown installed version, is reported as a new version. For example, disponible
				// 2.1 against instalada 2.0 reports 2.1 as new.
				if (disponible == null)
				{
					Fallo("No se ha podido consultar el servidor de actualizaciones.");
				}
				else if (instalada != null && disponible <= instalada)
				{
					Hecho($"Estás en la última versión ({instalada}).");
				}
				else
				{
					Hecho($"Hay una versión nueva ({disponible}). Se instalará sola la próxima vez que abras el launcher.");
				}
			});
		}

		// --- Borrado total ----------------------------------------------

		private async Task PrepararBorrado()
		{
			await Ejecutar(async () =>
			{
				// The summary is loaded before the flag is set, so the panel never shows the empty
				// default counts. If Resumen throws, Ejecutar reports it and the panel stays
				// closed.
				_resumen = await Task.Run(Mantenimiento.Resumen);
				_confirmandoBorrado = true;
			});
		}

		private async Task Borrar()
		{
			await Ejecutar(async () =>
			{
				// BorrarTodo returns a description of what failed, and any non-empty text counts
				// as failure. On failure the confirmation panel stays open, so the user can retry
				// or cancel.
				string fallo = await Task.Run(Mantenimiento.BorrarTodo);

				if (extensions.IsNotEmpty(fallo))
				{
					Fallo("No se ha podido borrar todo: " + fallo);
					return;
				}

				// Success closes the panel and records the message before navigating to
				// ScreenE.Login.
				_confirmandoBorrado = false;
				Hecho("Borrado. Al reabrir habrá que iniciar sesión.");
				Flow.Go(ScreenE.Login);
			});
		}

		// --- Soporte ----------------------------------------------------

		/// <summary>
		/// Patrón común de estas acciones: bloquearlas mientras trabajan y mostrar el error en pantalla
		/// en lugar de dejar que una excepción se pierda sin que nadie se entere.
		/// </summary>
		private async Task Ejecutar(Func<Task> accion)
		{
			// A call made while another action is still running returns at once without doing
			// anything. This backs up the disabled buttons against fast repeated clicks.
			if (_ocupado) return;

			_ocupado = true;
			_aviso = "";
			_error = "";
			// Forces a render before the action starts, so the buttons disable and the old banner
			// disappears even when the action takes a while.
			StateHasChanged();

			// Any exception becomes an on-screen error through Fallo, and finally always releases
			// _ocupado. The EventCallback that invoked the handler then re-renders with the final
			// state.
			try { await accion(); }
			catch (Exception ex) { Fallo(ex.Message); }
			finally { _ocupado = false; }
		}

		/// <summary>
		/// Sets a success message and clears any error.
		/// </summary>
		private void Hecho(string mensaje) { _error = ""; _aviso = mensaje; }

		/// <summary>
		/// Sets an error message and clears any success message.
		/// </summary>
		private void Fallo(string mensaje) { _aviso = ""; _error = mensaje; }

		// --- Pantalla ---------------------------------------------------

		protected override void BuildRenderTree(RenderTreeBuilder builder)
		{
			// The header is static markup; everything below depends on component state.
			builder.AddMarkupContent(0, "<div class=\"cab\"><span class=\"ico\"><span class=\"material-symbols-rounded i34\">settings</span></span>\r\n    <div><h1>Ajustes</h1>\r\n        <p>Todo lo que antes había que escribir a mano en una consola.</p></div></div>\r\n\r\n");

			builder.OpenElement(1, "div");
			builder.AddAttribute(2, "class", "contenido");
			builder.OpenElement(3, "div");
			builder.AddAttribute(4, "class", "col ancha");

			// Resultado de la última acción
			if (extensions.IsNotEmpty(_aviso))
			{
				// Success banner, rendered only while _aviso has text.
				builder.OpenElement(5, "div");
				builder.AddAttribute(6, "class", "aviso ok");
				builder.AddMarkupContent(7, "<span class=\"ico material-symbols-rounded i20\">check_circle</span>\r\n                ");
				builder.OpenElement(8, "div");
				builder.AddAttribute(9, "class", "cuerpo");
				builder.OpenElement(10, "p");
				builder.AddContent(11, _aviso);
				builder.CloseElement();
				builder.CloseElement();
				builder.CloseElement();
			}

			// Error banner, checked separately from the success banner. Hecho and Fallo keep them
			// from both showing.
			if (extensions.IsNotEmpty(_error))
			{
				builder.OpenElement(12, "div");
				builder.AddAttribute(13, "class", "aviso err");
				builder.AddMarkupContent(14, "<span class=\"ico material-symbols-rounded i20\">error</span>\r\n                ");
				builder.OpenElement(15, "div");
				builder.AddAttribute(16, "class", "cuerpo");
				builder.OpenElement(17, "p");
				builder.AddContent(18, _error);
				builder.CloseElement();
				builder.CloseElement();
				builder.CloseElement();
			}

			// Accesos directos
			builder.OpenElement(19, "button");
			builder.AddAttribute(20, "class", "accion");
			// All action buttons share _ocupado, so starting any action locks all of them until it
			// ends.
			builder.AddAttribute(21, "disabled", _ocupado);
			builder.AddAttribute(22, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, AccesosDirectos));
			builder.AddMarkupContent(23, "<span class=\"ico material-symbols-rounded i20\">desktop_windows</span>\r\n            ");
			builder.AddMarkupContent(24, "<span class=\"cuerpo\"><span class=\"tit\">Accesos directos en el escritorio</span>\r\n                <span class=\"des\">Un icono por licencia. Doble clic y se abre esa empresa directamente.</span></span>\r\n            ");
			builder.AddMarkupContent(25, "<span class=\"flecha material-symbols-rounded i16\">chevron_right</span>");
			builder.CloseElement();

			builder.AddMarkupContent(26, "\r\n\r\n        ");

			// Antivirus
			builder.OpenElement(27, "button");
			builder.AddAttribute(28, "class", "accion");
			builder.AddAttribute(29, "disabled", _ocupado);
			builder.AddAttribute(30, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, ExcluirAntivirus));
			builder.AddMarkupContent(31, "<span class=\"ico material-symbols-rounded i20\">shield</span>\r\n            ");
			builder.OpenElement(32, "span");
			builder.AddAttribute(33, "class", "cuerpo");
			builder.AddMarkupContent(34, "<span class=\"tit\">Excluir Belvevan del antivirus</span>\r\n                ");
			builder.OpenElement(35, "span");
			builder.AddAttribute(36, "class", "des");
			// Only a confirmed true shows the already-excluded text. Both false and null, where
			// the check failed or has not finished, show the default description.
			if (_defenderAplicado == true)
				builder.AddMarkupContent(37, "Ya está excluido. Puedes volver a aplicarlo si algo ha cambiado.");
			else
				builder.AddMarkupContent(38, "Hace que descargue y arranque más rápido. Windows te pedirá permiso.");
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(39, "\r\n            ");
			builder.AddMarkupContent(40, "<span class=\"flecha material-symbols-rounded i16\">chevron_right</span>");
			builder.CloseElement();

			builder.AddMarkupContent(41, "\r\n\r\n        ");

			// Carpeta
			builder.OpenElement(42, "button");
			builder.AddAttribute(43, "class", "accion");
			builder.AddAttribute(44, "disabled", _ocupado);
			builder.AddAttribute(45, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, AbrirCarpeta));
			builder.AddMarkupContent(46, "<span class=\"ico material-symbols-rounded i20\">folder_open</span>\r\n            ");
			builder.AddMarkupContent(47, "<span class=\"cuerpo\"><span class=\"tit\">Abrir la carpeta de Belvevan</span>\r\n                <span class=\"des\">Donde viven el programa descargado y los datos de cada licencia.</span></span>\r\n            ");
			builder.AddMarkupContent(48, "<span class=\"flecha material-symbols-rounded i16\">chevron_right</span>");
			builder.CloseElement();

			builder.AddMarkupContent(49, "\r\n\r\n        ");

			// Actualizaciones
			builder.OpenElement(50, "button");
			builder.AddAttribute(51, "class", "accion");
			builder.AddAttribute(52, "disabled", _ocupado);
			builder.AddAttribute(53, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, BuscarActualizacion));
			builder.AddMarkupContent(54, "<span class=\"ico material-symbols-rounded i20\">system_update_alt</span>\r\n            ");
			builder.OpenElement(55, "span");
			builder.AddAttribute(56, "class", "cuerpo");
			builder.AddMarkupContent(57, "<span class=\"tit\">Buscar actualizaciones del launcher</span>\r\n                ");
			builder.OpenElement(58, "span");
			builder.AddAttribute(59, "class", "des");
			builder.AddContent(60, "Tienes la ");
			// The version text comes from Flow, while BuscarActualizacion compares against
			// SelfUpdate.VersionInstalada.
			builder.AddContent(61, Flow.LauncherVersion);
			builder.AddContent(62, ". Se actualiza solo al abrir, pero puedes comprobarlo.");
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(63, "\r\n            ");
			builder.AddMarkupContent(64, "<span class=\"flecha material-symbols-rounded i16\">chevron_right</span>");
			builder.CloseElement();

			builder.AddMarkupContent(65, "\r\n\r\n        <div class=\"sep\"></div>");

			// Borrado total
			if (_confirmandoBorrado)
			{
				// The confirmation panel replaces the plain wipe button while _confirmandoBorrado
				// is set.
				builder.OpenElement(66, "div");
				builder.AddAttribute(67, "class", "panel");
				builder.AddMarkupContent(68, "<h2>Borrar todo y empezar de cero</h2>\r\n                ");
				builder.OpenElement(69, "div");
				builder.AddAttribute(70, "class", "aviso err");
				builder.AddMarkupContent(71, "<span class=\"ico material-symbols-rounded i20\">delete_forever</span>\r\n                    ");
				builder.OpenElement(72, "div");
				builder.AddAttribute(73, "class", "cuerpo");
				builder.AddMarkupContent(74, "<span class=\"tit\">Esto no se puede deshacer</span>\r\n                        ");
				builder.OpenElement(75, "p");
				builder.AddMarkupContent(76, "\r\n                            Se borra el programa descargado (");
				// Counts are printed as stored in _resumen, and each byte total passes through
				// Legible.
				builder.AddContent(77, _resumen.Versiones);
				builder.AddMarkupContent(78, " versión(es), ");
				builder.AddContent(79, Legible(_resumen.BytesPrograma));
				builder.AddMarkupContent(80, "),\r\n                            los datos locales de ");
				builder.AddContent(81, _resumen.Organizaciones);
				builder.AddContent(82, " licencia(s) (");
				builder.AddContent(83, Legible(_resumen.BytesDatos));
				builder.AddMarkupContent(84, ")\r\n                            y las ");
				builder.AddContent(85, _resumen.Licencias);
				builder.AddMarkupContent(86, " licencia(s) guardadas. La próxima vez tendrás que iniciar sesión otra vez.\r\n                        ");
				builder.CloseElement();
				builder.AddMarkupContent(87, "\r\n                        ");
				builder.OpenElement(88, "p");
				builder.AddAttribute(89, "class", "nota");
				builder.AddMarkupContent(90, "\r\n                            El launcher ocupa además ");
				// Reported for information only; BytesLauncher is not part of what BorrarTodo is
				// said to remove.
				builder.AddContent(91, Legible(_resumen.BytesLauncher));
				builder.AddMarkupContent(92, " en su propia carpeta y no se borra:\r\n                            es el programa que estás usando ahora mismo.\r\n                        ");
				builder.CloseElement();
				builder.CloseElement();
				builder.CloseElement();
				builder.AddMarkupContent(93, "\r\n                ");
				builder.OpenElement(94, "div");
				builder.AddAttribute(95, "class", "botones");
				builder.OpenElement(96, "button");
				builder.AddAttribute(97, "class", "bot peligro");
				builder.AddAttribute(98, "disabled", _ocupado);
				builder.AddAttribute(99, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Borrar));
				// While Borrar runs, the confirm button shows a spinner and "Borrando...".
				if (_ocupado)
				{
					builder.AddMarkupContent(100, "<span class=\"rueda\"></span>\r\n                            ");
					builder.AddMarkupContent(101, "<span>Borrando...</span>");
				}
				else
				{
					builder.AddMarkupContent(102, "<span>Sí, borrarlo todo</span>");
				}
				builder.CloseElement();
				builder.AddMarkupContent(103, "\r\n                    ");
				builder.OpenElement(104, "button");
				builder.AddAttribute(105, "class", "bot sec");
				builder.AddAttribute(106, "disabled", _ocupado);
				// Cancel only clears the flag, without going through Ejecutar. It is disabled
				// while busy, so it cannot interrupt a wipe.
				builder.AddAttribute(107, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => { _confirmandoBorrado = false; }));
				builder.AddContent(108, "Cancelar");
				builder.CloseElement();
				builder.CloseElement();
				builder.CloseElement();
			}
			else
			{
				builder.OpenElement(109, "button");
				builder.AddAttribute(110, "class", "accion");
				builder.AddAttribute(111, "disabled", _ocupado);
				// Opens the confirmation panel through PrepararBorrado, after the summary loads.
				builder.AddAttribute(112, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, PrepararBorrado));
				builder.AddMarkupContent(113, "<span class=\"ico malo material-symbols-rounded i20\">delete_forever</span>\r\n                ");
				builder.AddMarkupContent(114, "<span class=\"cuerpo\"><span class=\"tit\">Borrar todo y empezar de cero</span>\r\n                    <span class=\"des\">Programa, datos y licencias. Se usa cuando algo está tan roto que no compensa arreglarlo.</span></span>\r\n                ");
				builder.AddMarkupContent(115, "<span class=\"flecha material-symbols-rounded i16\">chevron_right</span>");
				builder.CloseElement();
			}

			// Diagnóstico
			builder.OpenElement(116, "div");
			builder.AddAttribute(117, "class", "panel mt3");
			builder.AddMarkupContent(118, "<h2>Diagnóstico</h2>\r\n            ");

			builder.OpenElement(119, "div");
			builder.AddAttribute(120, "class", "fila");
			builder.AddMarkupContent(121, "<span class=\"dim\">Launcher</span><span class=\"hueco\"></span>");
			builder.OpenElement(122, "span");
			builder.AddContent(123, Flow.LauncherVersion);
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(124, "\r\n            ");

			builder.OpenElement(125, "div");
			builder.AddAttribute(126, "class", "fila mt1");
			builder.AddMarkupContent(127, "<span class=\"dim\">Ejecutable</span><span class=\"hueco\"></span>");
			builder.OpenElement(128, "span");
			builder.AddAttribute(129, "class", "archivo");
			builder.AddContent(130, _rutaExe);
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(131, "\r\n            ");

			builder.OpenElement(132, "div");
			builder.AddAttribute(133, "class", "fila mt1");
			builder.AddMarkupContent(134, "<span class=\"dim\">Datos</span><span class=\"hueco\"></span>");
			builder.OpenElement(135, "span");
			builder.AddAttribute(136, "class", "archivo");
			builder.AddContent(137, Flow.RutaConfiguracion);
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(138, "\r\n            ");

			// One style is shared by both URL rows: empty when _urlsDeProduccion holds, the error
			// colour otherwise.
			string estiloUrl = _urlsDeProduccion ? "" : "color:var(--error)";

			builder.OpenElement(139, "div");
			builder.AddAttribute(140, "class", "fila mt1");
			builder.AddMarkupContent(141, "<span class=\"dim\">Servidor de versiones</span><span class=\"hueco\"></span>\r\n                ");
			builder.OpenElement(142, "span");
			builder.AddAttribute(143, "class", "archivo");
			builder.AddAttribute(144, "style", estiloUrl);
			builder.AddContent(145, _ajustes.UpdateUrl);
			builder.CloseElement();
			builder.CloseElement();
			builder.AddMarkupContent(146, "\r\n            ");

			builder.OpenElement(147, "div");
			builder.AddAttribute(148, "class", "fila mt1");
			builder.AddMarkupContent(149, "<span class=\"dim\">CDN del launcher</span><span class=\"hueco\"></span>\r\n                ");
			builder.OpenElement(150, "span");
			builder.AddAttribute(151, "class", "archivo");
			builder.AddAttribute(152, "style", estiloUrl);
			builder.AddContent(153, _ajustes.LauncherUpdateBaseUrl);
			builder.CloseElement();
			builder.CloseElement();

			// The warning appears under the same condition that colours the URLs red.
			if (!_urlsDeProduccion)
			{
				builder.AddMarkupContent(154, "<p class=\"nota\" style=\"color:var(--error)\">\r\n                    Este equipo NO está apuntando a los servidores de producción. Suele ser un appsettings.json\r\n                    olvidado junto al ejecutable: mientras siga ahí, no recibirá actualizaciones.\r\n                </p>");
			}

			// Closes the diagnostics panel, the wide column and the outer content div.
			builder.CloseElement();
			builder.CloseElement();
			builder.CloseElement();
		}
	}
}
