/*
 * Provides a base WPF page that the shell can show either in the main navigation frame or inside a
 * flyout, and can move between the two. A page is identified by a name given at construction: a
 * Guid marks it as session-bound, a plain string does not. Loaded and Unloaded events drive the
 * virtual hooks, with a one-time load hook followed by a render hook on every load. Navigation,
 * back and flyout operations go either to the page's own NavigationService or through
 * NavigationHelper.Current. ContentPageHelper caches one instance per page type, and ClosePage
 * drops this instance from that cache.
 */
using Core.ViewModel;
using Manager.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace Manager.Pages
{
    public abstract class ContentPage : Page
    {
        /// <summary>
        /// Holds the Guid text for session-bound pages or the caller's string otherwise, and is
        /// exposed through PageName.
        /// </summary>
        protected readonly string pageName;
        /// <summary>
        /// True only when the Guid constructor was used; ContentPageHelper reads it through
        /// SessionBasedLifetime to decide whether to stamp and later evict the page by session.
        /// </summary>
        protected readonly bool isSessionBased;
        /// <summary>
        /// Set only by the base OnPageLoaded, so it stays false if an override skips calling base.
        /// </summary>
        protected bool isPageLoaded;

        /// <summary>
        /// Chooses the branch in CancelFlyoutOrPage and TogglePageExpansion; false unless set, per
        /// the registered metadata default.
        /// </summary>
        public bool IsPageRenderedInsideFlyout
        {
            get { return (bool)GetValue(IsPageRenderedInsideFlyoutProperty); }
            set { SetValue(IsPageRenderedInsideFlyoutProperty, value); }
        }

        /// <summary>
        /// Sets or retrieves the toggle expander button. 
        /// </summary>
        public Button ToggleExpanderButton
        {
            get { return (Button)GetValue(ToggleExpanderButtonProperty); }
            set { SetValue(ToggleExpanderButtonProperty, value); }
        }

        public static readonly DependencyProperty IsPageRenderedInsideFlyoutProperty = DependencyProperty.Register("IsPageRenderedInsideFlyout", typeof(bool), typeof(ContentPage), new PropertyMetadata(false));

        /// <summary>
        /// Sets or retrieves the toggle expander button. 
        /// </summary>
        public static readonly DependencyProperty ToggleExpanderButtonProperty = DependencyProperty.Register(name: "ToggleExpanderButton", propertyType: typeof(Button), ownerType: typeof(ContentPage), typeMetadata: new UIPropertyMetadata(null));

        /// <summary>
        /// KeepAlive keeps this same instance when navigating back, so Loaded can fire many times
        /// on one object. Being private, it forces subclasses through one of the two naming
        /// constructors.
        /// </summary>
        private ContentPage()
        {
            this.KeepAlive = true;
            this.Loaded += new RoutedEventHandler(ContentPage_Loaded);
            this.Unloaded += new RoutedEventHandler(ContentPage_Unloaded);
        }

        /// <summary>
        /// The Guid's string form becomes the page name, and the page is flagged as session-bound.
        /// </summary>
        protected ContentPage(Guid a) : this()
        {
            this.pageName = a.ToString();
            this.isSessionBased = true;
        }

        /// <summary>
        /// Gives the page a fixed name and a lifetime that does not depend on any session.
        /// </summary>
        protected ContentPage(string a) : this()
        {
            this.pageName = a;
            this.isSessionBased = false;
        }

        /// <summary>
        /// Runs OnPageLeaving every time the page leaves the visual tree, including moves between
        /// the frame and the flyout.
        /// </summary>
        private void ContentPage_Unloaded(object sender, RoutedEventArgs e)
        {
            this.OnPageLeaving();
        }

        /// <summary>
        /// Because Loaded repeats for a kept-alive page, the flag limits OnPageLoaded to the first
        /// load. OnPageRendered still runs on every load, after OnPageLoaded on the first one.
        /// </summary>
        private void ContentPage_Loaded(object sender, RoutedEventArgs e)
        {
            if (!isPageLoaded)
            {
                this.OnPageLoaded();
            }
            this.OnPageRendered();
        }

        public string PageName
        {
            get
            {
                return this.pageName;
            }
        }

        public string PageTitle
        {
            get;
            protected set;
        }

        public string PageDescription
        {
            get;
            protected set;
        }

        /// <summary>
        /// Assigned by ContentPageHelper.GetOrCreatePage for session-bound pages and matched
        /// case-insensitively in ContentPageHelper.CloseSession; it holds an empty string if no
        /// session had been started when the page was created.
        /// </summary>
        public string SessionId
        {
            get;
            set;
        }

        public bool SessionBasedLifetime
        {
            get
            {
                return this.isSessionBased;
            }
        }

        protected bool ValidatePageOnNavigation
        {
            get;
            set;
        }

        /// <summary>
        /// Default check that always passes; Navigate calls it on the current page before leaving
        /// it, so an override returning false blocks navigation.
        /// </summary>
        protected internal virtual PageValidationResult OnValidateContentPage()
        {
            return new PageValidationResult
            {
                Result = true
            };
        }

        /// <summary>
        /// Overrides must call base, otherwise isPageLoaded never becomes true and this hook runs
        /// on every Loaded.
        /// </summary>
        protected virtual void OnPageLoaded()
        {
            this.isPageLoaded = true;
        }

        protected virtual void OnPageRendered()
        {
        }

        protected virtual void OnPageLeaving()
        {
        }

        /// <summary>
        /// Tries three exits in order: close the flyout, step back in the page's own navigator, or
        /// step back in the main navigation service. NavigationService is null when the page is not
        /// hosted in a navigator, and the null-conditional then fails the == true test. If no
        /// navigator can go back, nothing happens.
        /// </summary>
        protected virtual void CancelFlyoutOrPage()
        {
            if (IsPageRenderedInsideFlyout)
            {
                CloseFlyout();
            }
            else if (NavigationService?.CanGoBack == true)
            {
                NavigationService.GoBack();
            }
            else
            {
                var _navService = NavigationHelper.Current.MainNavigationService;
                if (_navService.CanGoBack)
                {
                    _navService.GoBack();
                }
            }
        }

        /// <summary>
        /// Validation is run on this page, not on the target; when it fails the call returns
        /// silently. NavigationService must be non-null here, so the page has to be hosted in a
        /// frame.
        /// </summary>
        public void Navigate(ContentPage page)
        {
            if (this.OnValidateContentPage().Result)
            {
                NavigationService.Navigate(page);
            }
        }

        public void ShowInsideFlyout(ContentPage page)
        {
            NavigationHelper.Current.ShowInsideFlyout(page);
        }

        public void CloseFlyout()
        {
            NavigationHelper.Current.CloseFlyout();
        }

        /// <summary>
        /// Removes the cache entry for this page's runtime type, so the next GetOrCreatePage of
        /// that type builds a new instance. Detaching Loaded stops both load hooks for this
        /// instance if it is shown again, while the Unloaded handler stays attached.
        /// </summary>
        public void ClosePage()
        {
            ContentPageHelper.RemovePage(this);
            this.Loaded -= ContentPage_Loaded;
        }

        /// <summary>
        /// Swaps the page between the flyout and the main frame and returns one of two fixed string
        /// literals, chosen by where the page was before the call.
        /// </summary>
        public string TogglePageExpansion()
        {
            if (IsPageRenderedInsideFlyout)
            {
                // Inside a flyout, CancelFlyoutOrPage closes the flyout first, so the main frame
                // can then navigate to this same kept-alive instance.
                CancelFlyoutOrPage();
                NavigationHelper.Current.Navigate(this);
                return "m 121.94454,753.23623 c -5.07664,-5.09783 -9.23025,-9.78317 -9.23025,-10.41185 0,-0.62869 37.8,-38.61787 84,-84.42042 49.74819,-49.3202 84,-84.01572 84,-85.08814 0,-1.72479 -2.52937,-1.81184 -53.25,-1.83276 -50.34776,-0.0208 -53.48051,-0.1266 -57.47934,-1.94186 -10.19707,-4.62893 -11.10258,-18.51255 -1.61305,-24.73185 2.58112,-1.69162 7.37819,-1.82132 76.79774,-2.07627 l 74.04465,-0.27194 4.44146,2.27194 c 2.4428,1.24957 5.3678,3.54218 6.5,5.09469 2.02724,2.77982 2.06273,3.93247 2.3338,75.79934 0.17669,46.84587 -0.0862,74.31874 -0.73405,76.72488 -0.55512,2.06156 -2.36603,5.04811 -4.02424,6.63678 -2.45225,2.3494 -4.10531,2.96735 -8.85733,3.31108 -5.41562,0.39173 -6.1052,0.19187 -9.43997,-2.7361 -1.97866,-1.73728 -4.13767,-4.79526 -4.79781,-6.79551 -0.89715,-2.71838 -1.07674,-16.47257 -0.71116,-54.46416 0.38114,-39.60865 0.21428,-51.20319 -0.75598,-52.5301 -1.09868,-1.50253 -11.19796,8.19902 -85.89689,82.51415 -46.5585,46.31929 -84.97706,84.21689 -85.37458,84.21689 -0.39751,0 -4.87636,-4.17096 -9.953,-9.26879 z M 407.77283,474.27696 c -2.4428,-1.24957 -5.3678,-3.54218 -6.5,-5.09469 -2.02724,-2.77982 -2.06273,-3.93247 -2.3338,-75.79934 -0.17669,-46.84587 0.0861,-74.31874 0.73405,-76.72488 0.55512,-2.06156 2.36603,-5.04811 4.02424,-6.63678 2.45225,-2.3494 4.10531,-2.96735 8.85733,-3.31108 5.41562,-0.39173 6.1052,-0.19187 9.43997,2.7361 1.97866,1.73728 4.13767,4.79526 4.79781,6.79551 0.89715,2.71838 1.07674,16.47257 0.71116,54.46416 -0.3915,40.68575 -0.2303,51.17372 0.80792,52.56321 1.16111,1.55396 8.66366,-5.59925 71.5999,-68.2659 38.66658,-38.50096 76.93884,-76.51861 85.04946,-84.48365 l 14.74658,-14.48191 9.50342,9.46391 c 5.22688,5.20514 9.50342,9.99562 9.50342,10.6455 0,0.64989 -37.8,38.65641 -84,84.45896 -48.61973,48.20145 -84,84.02632 -84,85.05556 0,1.67921 3.05069,1.79395 54.79509,2.0608 50.85153,0.26224 54.99319,0.41244 57.54774,2.08691 8.71762,5.71431 8.71739,18.6778 -4.4e-4,24.39134 -2.58112,1.69162 -7.3782,1.82132 -76.79774,2.07627 l -74.04465,0.27194 -4.44146,-2.27194 z";
            }
            else
            {
                // Outside a flyout, this steps back in a navigator before the same instance is
                // reopened inside the flyout.
                CancelFlyoutOrPage();
                ShowInsideFlyout(this);
                return "m 142.59019,810.50144 c -1.52182,-0.23002 -2.50776,-0.8376 -2.19098,-1.35017 0.31679,-0.51257 -0.12558,-0.93194 -0.98304,-0.93194 -2.02541,0 -9.55902,-7.53361 -9.55902,-9.55902 0,-0.85746 -0.39257,-1.31639 -0.87238,-1.01985 -1.83179,1.1321 -2.10561,-9.00107 -2.10561,-77.92113 0,-68.92006 0.27382,-79.05323 2.10561,-77.92113 0.47981,0.29654 0.87238,-0.12787 0.87238,-0.94313 0,-2.33662 5.08427,-7.773 8.67119,-9.27171 8.05563,-3.36586 17.20917,-0.0647 21.07881,7.60198 2.24786,4.45353 2.25,4.5075 2.25,56.77726 0,46.99652 0.16248,52.38185 1.59703,52.93234 1.15942,0.44491 22.73822,-20.50563 78.75,-76.4572 68.90931,-68.83523 77.60708,-77.18892 81.40297,-78.18276 12.13273,-3.1766 23.39095,8.08162 20.21435,20.21435 -0.99384,3.79589 -9.34753,12.49366 -78.18276,81.40297 -55.95157,56.01178 -76.90211,77.59058 -76.4572,78.75 0.5505,1.43458 5.94041,1.59703 52.98694,1.59703 l 52.3741,0 4.40729,2.32502 c 7.65209,4.0368 10.87867,13.02102 7.54325,21.00379 -1.54673,3.70186 -6.95175,8.66352 -9.4627,8.6865 -1.28734,0.0118 -1.36815,0.20877 -0.35035,0.85408 0.86963,0.55138 -0.29175,1.06009 -3.38957,1.48469 -5.05836,0.69333 -146.08274,0.62598 -150.70031,-0.072 z M 432.35715,515.71732 c -8.04828,-2.84552 -12.62728,-11.48686 -10.46435,-19.74799 0.99384,-3.79589 9.34753,-12.49366 78.18276,-81.40297 55.95157,-56.01178 76.90211,-77.59058 76.4572,-78.75 -0.55049,-1.43455 -5.93582,-1.59703 -52.93234,-1.59703 -52.26976,0 -52.32373,-0.002 -56.77726,-2.25 -7.66666,-3.86964 -10.96784,-13.02317 -7.60198,-21.07881 1.54673,-3.70186 6.95175,-8.66352 9.4627,-8.6865 1.28734,-0.0118 1.36815,-0.20877 0.35035,-0.85408 -2.81144,-1.78255 10.10246,-2.1303 78.71249,-2.1196 67.56355,0.0105 78.65562,0.29783 77.59748,2.00994 -0.26027,0.42114 0.59852,1.0347 1.90844,1.36346 2.74896,0.68995 8.60451,6.95714 8.60451,9.2094 0,0.83833 0.39257,1.2816 0.87238,0.98506 1.83003,-1.13102 2.10593,8.97519 2.11661,77.53156 0.0107,68.61003 -0.33705,81.52393 -2.1196,78.71249 -0.64531,-1.0178 -0.8423,-0.93699 -0.85408,0.35035 -0.023,2.51095 -4.98464,7.91597 -8.6865,9.4627 -7.79896,3.25862 -17.16043,-0.0984 -21.03506,-7.54325 l -2.29375,-4.40729 0,-52.3741 c 0,-47.04653 -0.16245,-52.43644 -1.59703,-52.98694 -1.1594,-0.4449 -22.73912,20.50474 -78.75,76.45066 -86.05097,85.95117 -80.72493,81.40984 -91.15297,77.72294 z";
            }
        }
    }
}
