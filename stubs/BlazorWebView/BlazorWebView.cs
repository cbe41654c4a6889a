// Stand-in for the BlazorWebView control of Microsoft.AspNetCore.Components.WebView.WindowsForms
// (not served here), so the desktop start (001_SolvaZa/Desktop) compiles on this machine. It holds
// only the members ShellForm and VistaBlazor use: the host page, the services, the root components,
// the file provider and the WebView2 control it sits on. It draws no Blazor: on Windows the real
// package takes its place (a PackageReference instead of the reference to this project).
using System.ComponentModel;
using Microsoft.AspNetCore.Components;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.FileProviders;
using Microsoft.Web.WebView2.WinForms;

namespace Microsoft.AspNetCore.Components.WebView.WindowsForms
{
    public class BlazorWebView : Control
    {
        public BlazorWebView()
        {
            WebView = new WebView2 { Dock = DockStyle.Fill };
            Controls.Add(WebView);
        }

        /// <summary>The WebView2 control the page is shown in.</summary>
        public WebView2 WebView { get; }

        /// <summary>The host page, relative to the content root (the program's folder).</summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string HostPage { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IServiceProvider Services { get; set; }

        public RootComponentsCollection RootComponents { get; } = new();

        /// <summary>The files of the content root; a subclass may put others in front.</summary>
        public virtual IFileProvider CreateFileProvider(string contentRootDir) => new PhysicalFileProvider(contentRootDir);
    }

    /// <summary>A component type and the CSS selector of the element it is drawn in.</summary>
    public record RootComponent(string Selector, Type ComponentType);

    public class RootComponentsCollection : List<RootComponent>
    {
        public void Add<TComponent>(string selector) where TComponent : IComponent =>
            Add(new RootComponent(selector, typeof(TComponent)));
    }
}

namespace Microsoft.Extensions.DependencyInjection
{
    public static class BlazorWebViewServiceCollectionExtensions
    {
        /// <summary>The services the control needs; the stand-in needs none of its own.</summary>
        public static IServiceCollection AddWindowsFormsBlazorWebView(this IServiceCollection services) => services;
    }
}
