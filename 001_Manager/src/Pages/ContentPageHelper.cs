/*
 * Keeps one cached ContentPage per concrete page type together with a single current session id,
 * shared through static state by the whole application. GetOrCreatePage creates a page on first
 * request and stamps session-bound pages with the active id. StartSession sets that id only when
 * none is active, and CloseSession evicts the pages stamped with it and clears it.
 */
using Core.ViewModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Manager.Pages
{
    internal class ContentPageHelper
    {
        /// <summary>
        /// An empty string means no session is active; StartSession and CloseSession switch between
        /// the two states.
        /// </summary>
        private static string currentSessionId;
        /// <summary>
        /// Keyed by the concrete page type, so at most one instance of each type is cached.
        /// </summary>
        private static Dictionary<Type, ContentPage> pageCache;

        static ContentPageHelper()
        {
            currentSessionId = string.Empty;
            pageCache = new Dictionary<Type, ContentPage>();
        }

        /// <summary>
        /// Returns the cached instance when present. Otherwise it constructs a new one and stamps a
        /// session-bound page with the current id, which is empty if no session is active.
        /// </summary>
        internal static T GetOrCreatePage<T>() where T : ContentPage, new()
        {
            T t = null;
            var _pageType = typeof(T);
            if (pageCache.ContainsKey(_pageType))
            {
                t = pageCache[_pageType] as T;
            }

            if (t == null)
            {
                t = new T();
                if (t.SessionBasedLifetime)
                {
                    t.SessionId = currentSessionId;
                }

                pageCache.Add(typeof(T), t);
            }

            return t;
        }

        internal static bool IsPageCached<T>()
        {
            var _pageType = typeof(T);
            return pageCache.ContainsKey(_pageType);
        }

        internal static T GetPage<T>() where T : ContentPage
        {
            T t = null;
            var _pageType = typeof(T);
            if (pageCache.ContainsKey(_pageType))
            {
                t = pageCache[_pageType] as T;
            }
            return t;
        }

        /// <summary>
        /// Returns null when the page is not cached or its DataContext is not of type vm.
        /// </summary>
        internal static vm GetViewModel<pg, vm>() where pg : ContentPage where vm : ViewModelBase
        {
            var _pageInstance = GetPage<pg>();
            return _pageInstance?.DataContext as vm;
        }

        /// <summary>
        /// Looks up the page by its runtime type, so any cached instance of the same type is
        /// removed even if it is a different object.
        /// </summary>
        internal static bool RemovePage(ContentPage page)
        {
            Type _currentPageType = page.GetType();
            if (pageCache.ContainsKey(_currentPageType))
            {
                pageCache.Remove(_currentPageType);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Requires Application.Current.MainWindow to be a MainWindow.
        /// </summary>
        internal static void ShowHeader()
        {
            (Application.Current.MainWindow as MainWindow).header.Visibility = Visibility.Visible;
        }

        internal static void ShowFooter()
        {
            (Application.Current.MainWindow as MainWindow).footer.Visibility = Visibility.Visible;
        }

        internal static void ClearCache()
        {
            pageCache.Clear();
        }

        /// <summary>
        /// Returns false and keeps the existing id while a session is active, so a new Guid is only
        /// issued after CloseSession.
        /// </summary>
        internal static bool StartSession()
        {
            if (string.IsNullOrWhiteSpace(currentSessionId))
            {
                currentSessionId = Guid.NewGuid().ToString();
            }
            else { return false; }

            return true;
        }

        internal static void CloseSession()
        {
            ContentPage _contentPageToRemove = null;
            // Keys are copied to a list because removing from a Dictionary while enumerating its
            // Keys throws.
            var _keyEnumerable = pageCache.Keys.ToList();

            foreach (var key in _keyEnumerable)
            {
                // Only session-bound pages stamped with the current id are removed; a failed
                // Remove is logged and the loop continues.
                if (pageCache.TryGetValue(key, out _contentPageToRemove) && _contentPageToRemove.SessionBasedLifetime
                    && _contentPageToRemove.SessionId.Equals(currentSessionId, StringComparison.InvariantCultureIgnoreCase)
                    && !pageCache.Remove(key))
                {
                    ErrorLogger.GetInstance().WriteError(Guid.Empty, "ContentPageHelper",
                        "CloseSession", key.ToString(), "Unable to remove the page from cache");
                }
            }

            // Clearing the id lets the next StartSession issue a fresh Guid.
            currentSessionId = string.Empty;
        }
    }
}
