namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Web;
    using Amazon;
    using Amazon.IdentityManagement;
    using Amazon.IdentityManagement.Model;
    using Amazon.SimpleNotificationService;
    using Amazon.SimpleNotificationService.Model;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Logging;
    using Newtonsoft.Json;

    #endregion

    /// <summary>Provides integration with Amazon for storng push notification endpoints.</summary>
    public class NotificationProviderAmazon : INotificationProvider
    {
        #region Constants and Fields

        #region Fields

        private const string AmazonAttrCustomUserData = "CustomUserData";
        private const string AmazonAttrEnabled = "Enabled";
        private const string AmazonAttrToken = "Token";
        private const string AlbezoAppName = "AlbeZo Mobile";
        private const string CustomUserDataSeparator = ":";
        private const string MicrosoftXmlNotificationXmlFormat = "<?xml version=\"1.0\" encoding=\"utf-8\"?><wp:Notification xmlns:wp=\"WPNotification\"><wp:Toast><wp:Text1>{0}</wp:Text1><wp:Text2>{1}</wp:Text2></wp:Toast></wp:Notification>";
        private const string PatternApplicationPlatform = @"^arn\:aws\:sns\:.+?\/ALBEZO_(GOOGLE|APPLE|MICROSOFT)";

        private static readonly Regex RxAmazonSanitize = new Regex(@"[^a-zA-Z0-9_\-]", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private static readonly Regex RxAppPlatform = new Regex(PatternApplicationPlatform, RegexOptions.IgnoreCase | RegexOptions.Compiled);
        private static readonly Regex RxExtractTokenFromException = new Regex(@"endpoint\s(.+)\salready\sexists", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private readonly string _keyApiUserName;
        private readonly Dictionary<string, string> _platforms;
        private readonly AmazonSimpleNotificationServiceClient _sns;
        private readonly string _topicName;

        private string _arnTopic;

        #endregion

        #endregion

        #region Constructors and Destructors

        /// <summary>Initializes a new instance of the <see cref="NotificationProviderAmazon" /> class.</summary>
        /// <param name="createArgs">Arguments required to create an instance of the class.</param>
        public NotificationProviderAmazon(NotificationProviderArgs createArgs)
        {
            createArgs.ArgumentIsNotNull("createArgs");
            createArgs.ApiKey.ArgumentIsNotNullOrWhiteSpace("Error initializing Amazon notification provider: please check both configuration entries \"NotificationProvider.Key1\", \"NotificationProvider.Key2\" have non empty values.");
            createArgs.SecretKey.ArgumentIsNotNullOrWhiteSpace("Error initializing Amazon notification provider: please check both configuration entries \"NotificationProvider.Key1\", \"NotificationProvider.Key2\" have non empty values.");

            // Setup Amazon and get necessary identifiers
            _sns = new AmazonSimpleNotificationServiceClient(createArgs.ApiKey, createArgs.SecretKey, RegionEndpoint.USWest2);
            // The IAM user name is fetched once here; it becomes the first field of every
            // endpoint's custom user data and the base of the topic name, so changing credentials
            // changes which endpoints this provider recognises.
            _keyApiUserName = new AmazonIdentityManagementServiceClient(createArgs.ApiKey, createArgs.SecretKey, RegionEndpoint.USWest2).GetUser().User.UserName;

            // Setup platforms for enabled registrations
            _platforms = new Dictionary<string, string>();

            // Calculate topic name from the api user name and key
            _topicName = BuildTopicName(_keyApiUserName, createArgs.ApiKey);

            var request = new ListPlatformApplicationsRequest();
            ListPlatformApplicationsResponse response;
            do
            {
                response = _sns.ListPlatformApplications(request);
                foreach (PlatformApplication platformApplication in response.PlatformApplications)
                {
                    if (platformApplication.Attributes[AmazonAttrEnabled].Equals("true"))
                    {
                        Match match = RxAppPlatform.Match(platformApplication.PlatformApplicationArn);
                        if (match.Success)
                        {
                            // The key is the upper-cased platform word from the ARN, which must
                            // match NotificationPlatform.ToString().ToUpper() for lookups to
                            // succeed. Two enabled applications with the same platform word make
                            // Add throw and fail construction.
                            _platforms.Add(match.Groups[1].Value.ToUpper(), platformApplication.PlatformApplicationArn);
                        }
                    }
                }

                // Results are paged; the loop stops only when the service returns no continuation
                // token.
                request.NextToken = response.NextToken;
            }
            while (response.NextToken != null);
        }

        #endregion

        #region Public Methods and Operators

        /// <summary>Cleans Amazon subscriptions for a given resource returning a list of Albezo subscription/registration IDs that removed.</summary>
        /// <param name="cleanupSubscriptionArgs">The code of the resource.</param>
        /// <returns>A list of Albezo IDs that were removed from Amazon subscriptions.</returns>
        public IEnumerable<int> CleanupSubscriptions(NotificationProviderCleanupSubscriptionArgs cleanupSubscriptionArgs)
        {
            cleanupSubscriptionArgs.ArgumentIsNotNull("cleanupSubscriptionArgs");

            // An empty resource id would build a pattern matching every endpoint of this API user,
            // so it is rejected up front.
            if (cleanupSubscriptionArgs.ResourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("cleanupSubscriptionArgs");    
            }
            
            // Main processing entry for "unsubscribe" method
            var result = new List<int>();
            try
            {
                // Use distinct to limit to one Endpoint per platform. We don't want to multiple subscriptions because only one will receive a notification
                var platforms = _platforms.Keys.Select(platformKey => _platforms[platformKey]);
                // Endpoints are sorted by Albezo id descending and grouped by token. The Skip(1)
                // applies to each group, so the highest-id endpoint of each token is kept. For
                // example, ids 9, 7 and 5 under tokens A, A and B keep 9 and 5 and remove 7.
                IEnumerable<Endpoint> endpoints = platforms.SelectMany(arnApplicationPlatform => GetEndpointsByResource(cleanupSubscriptionArgs.ResourceId, arnApplicationPlatform)
                    // Lets order backwards on albezo id so we know we're unsubscribing the latest of the pack
                    .OrderByDescending((endpoint) => GetEndpointAlbezoId(endpoint))
                    // Group the endpoints sharing the same token together
                    .GroupBy((endpoint) => endpoint.Attributes[AmazonAttrToken], (endpoint) => endpoint)
                    .SelectMany((grouping) => grouping
                    // Have to skip the first item to leave at least one endpoint/subscription
                        .Skip(1)));

                foreach (var endpoint in endpoints)
                {
                    // The id is recorded before the remote calls, so an id can be returned even
                    // when its unsubscribe or delete then fails.
                    result.Add(GetEndpointAlbezoId(endpoint));
                    // The subscription is looked up and removed before the endpoint is deleted,
                    // because the lookup matches on the endpoint ARN.
                    Subscription subscription = GetSubscriptionByEndpoint(endpoint);
                    if (subscription != null)
                    {
                        _sns.Unsubscribe(subscription.SubscriptionArn);
                    }

                    _sns.DeleteEndpoint(new DeleteEndpointRequest { EndpointArn = endpoint.EndpointArn });
                }
            }
            catch (Exception ex)
            {
                // Any failure stops the loop but still returns the ids collected so far, so
                // callers get a partial list rather than an exception.
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
            }

            return result;
        }

        /// <summary>Creates a topic that endpoints subscribe to.</summary>
        /// <returns>True if created or already exists, otherwise false.</returns>
        public bool CreateTopic()
        {
            try
            {
                // Setup the topic and save it to get its ARN for future use
                var request = new CreateTopicRequest { Name = _topicName };
                // CreateTopic returns the existing topic's ARN when the name already exists, which
                // is why both cases count as success.
                CreateTopicResponse response = _sns.CreateTopic(request);
                _arnTopic = response.TopicArn;

                return true;
            }
            catch (Exception ex)
            {
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
                return false;
            }
        }

        /// <summary>Deletes existing topic.</summary>
        /// <returns>True if deleted successfully otherwise false.</returns>
        public bool DeleteTopic()
        {
            // Bail out if there's nothing to delete
            if (string.IsNullOrWhiteSpace(_arnTopic))
            {
                // With no topic ARN known there is nothing to delete, and that counts as success.
                return true;
            }

            try
            {
                _sns.DeleteTopic(_arnTopic);
                return true;
            }
            catch (Exception ex)
            {
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Gets the topic using the topic name calculated for this provider.
        /// </summary>
        /// <returns>True if the topic was found, otherwise false.</returns>
        public bool GetTopic()
        {
            try
            {
                Topic topic = _sns.FindTopic(_topicName);
                if (topic == null)
                {
                    return false;
                }

                // Ensure that a topic ARN is set (SendNotification requires topic to be set)
                if (string.IsNullOrWhiteSpace(_arnTopic))
                {
                    _arnTopic = topic.TopicArn;
                }
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        /// <summary>Sends a push notification directly to an Amazon endpoint found by its token.</summary>
        /// <param name="notification">Parameters required for the notification.</param>
        /// <returns>0 if success or another non-zero code if not.</returns>
        public int SendNotification(PushNotification notification)
        {
            // Bail out if there is no topic
            if (string.IsNullOrWhiteSpace(_arnTopic))
            {
                return -2307;
            }

            try
            {
                // Save time by verifying we didn't get a platform we don't support
                notification.ArgumentIsNotNull("notification");

                // Platform keys are compared upper-case, matching how the constructor stored them.
                string platformKey = notification.NotificationPlatform.ToString().ToUpper();
                if (!_platforms.ContainsKey(platformKey))
                {
                    return -2308;
                }

                string arnApplicationPlatform = _platforms[platformKey];
                Endpoint endpoint = GetEndpointByToken(notification.Recipient, arnApplicationPlatform);
                if (endpoint == null)
                {
                    return -2306;
                }

                // Setup the attributes (there are 2 to signify delivery of toast notification to Windows devices)
                var publishRequest = new PublishRequest();
                publishRequest.MessageAttributes.Add(
                    "AWS.SNS.MOBILE.MPNS.Type", new MessageAttributeValue { StringValue = "toast", DataType = "String" });

                publishRequest.MessageAttributes.Add(
                    "AWS.SNS.MOBILE.MPNS.NotificationClass", new MessageAttributeValue { StringValue = "realtime", DataType = "String" });

                // Use a json structure so each platform gets its own message
                publishRequest.MessageStructure = "json";
                publishRequest.Subject = AlbezoAppName;

                publishRequest.Message = JsonConvert.SerializeObject(
                    new
                    {
                        // The default message that goes to any subscriber without a platform specific message
                        @default = notification.Payload, 
                        // Note: Amazon doesn't support a flat dictionary so this is nested to represent each key appropriately
                        apns = JsonConvert.SerializeObject(
                            new
                            {
                                aps = new { title = AlbezoAppName, body = notification.Payload }
                            }), 
                        mpns = JsonConvert.SerializeObject(
                            new { aps = new { alert = notification.Payload } }), 
                        // This is a nuance in Amazon itself that we have to drop down into XML to support when trying to feed Windows Devices
                        wns = string.Format(
                            MicrosoftXmlNotificationXmlFormat, HttpUtility.HtmlEncode(AlbezoAppName), HttpUtility.HtmlEncode(notification.Payload))
                    });

                // ReSharper disable once JoinDeclarationAndInitializer
                bool sendNotification;

                // ReSharper disable once RedundantAssignment
                sendNotification = false;
                // At most two passes are made. A disabled endpoint is re-enabled and fetched
                // again, and publishing happens only once it reads as enabled. If it is still
                // disabled after two passes, the method returns 0 without publishing.
                for (int attempt = 0; !sendNotification && attempt < 2; attempt++)
                {
                    // Bail out if the subscription got disabled - we'll enable it and allow another round to happen for (x) times before doing nothing
                    if (endpoint.Attributes[AmazonAttrEnabled] == "false")
                    {
                        // Try to re-enable endpoint in case there was a communication failure or other exception
                        _sns.SetEndpointAttributes(
                            new SetEndpointAttributesRequest
                            {
                                EndpointArn = endpoint.EndpointArn,
                                Attributes = new Dictionary<string, string> { { AmazonAttrEnabled, "true" }, { AmazonAttrToken, notification.Recipient } }
                            });

                        // We'll allow a "loop style" check if we encounter issues making us fetch the endpoint again
                        endpoint = GetEndpointByToken(notification.Recipient, arnApplicationPlatform);
                    }

                    // Keep us in the loop
                    sendNotification = endpoint.Attributes[AmazonAttrEnabled] == "true";

                    if (sendNotification)
                    {
                        // All good? Publish!
                        publishRequest.TargetArn = endpoint.EndpointArn;
                        _sns.Publish(publishRequest);
                    }
                }
            }
            catch (EndpointDisabledException ex)
            {
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
                return -2305;
            }
            catch (Exception ex)
            {
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
                return -2304;
            }

            return 0;
        }

        /// <summary>Subscribes an endpoint (raw endpoint path to a specific device) to the subscription list.</summary>
        /// <param name="subscribeArgs">Represents the arguments required to create the endpoint.</param>
        /// <returns>True if subscription exists otherwise false.</returns>
        public bool Subscribe(NotificationProviderSubscribeArgs subscribeArgs)
        {
            // Bail out if there is no topic
            if (string.IsNullOrWhiteSpace(_arnTopic))
            {
                return false;
            }

            // Setup the platform arguments
            string platformKey;
            string arnApplicationPlatform;
            NotificationPlatform notificationPlatform;

            try
            {
                // Managed properly?
                notificationPlatform = subscribeArgs.Platform;
                // The platform is read before the null check on subscribeArgs, so null arguments
                // surface as an exception caught below and return false.
                platformKey = notificationPlatform.ToString().ToUpper();
                if (!_platforms.ContainsKey(platformKey))
                {
                    return false;
                }

                arnApplicationPlatform = _platforms[platformKey];
                subscribeArgs.ArgumentIsNotNull("subscribeArgs");

                // Are we subscribing or unsubscribing?
                if (subscribeArgs.Subscribe)
                {
                    // Setup the endpoint for this specific user/device - the custom user data shares the api user name, resource guid, and Albezo id into the endpoint
                    CreatePlatformEndpointResponse resultPlatformEndpoint = _sns.CreatePlatformEndpoint(
                        new CreatePlatformEndpointRequest
                        {
                            PlatformApplicationArn = arnApplicationPlatform,
                            Token              = subscribeArgs.Token,
                            Attributes         =
                                new Dictionary<string, string>
                                {
                                    { AmazonAttrEnabled, "true" },
                                    { AmazonAttrToken, subscribeArgs.Token },
                                    {
                                        AmazonAttrCustomUserData,
                                        string.Format(
                                            "{0}{3}{1}{3}{2}",
                                            _keyApiUserName,
                                            subscribeArgs.ResourceId,
                                            subscribeArgs.Id,
                                            CustomUserDataSeparator)
                                    }
                                }
                        });

                    // Subscribe the endpoint to the topic
                    _sns.Subscribe(_arnTopic, "application", resultPlatformEndpoint.EndpointArn);
                }
                else
                {
                    // The endpoint ARN is saved before deletion because the subscription lookup
                    // below needs it after the endpoint is gone.
                    string endpointArn = string.Empty;
                    Endpoint endpoint = GetEndpointByToken(subscribeArgs.Token, arnApplicationPlatform);

                    if (endpoint != null)
                    {
                        // store endpointArn 
                        endpointArn = endpoint.EndpointArn;
                        // delete the endpoint
                        _sns.DeleteEndpoint(new DeleteEndpointRequest { EndpointArn = endpointArn });
                    }

                    // Bail out if there's nothing to unsubscribe
                    if (string.IsNullOrWhiteSpace(endpointArn))
                    {
                        return true;
                    }

                    // Unsubscribing happens after the endpoint is deleted, using an Endpoint
                    // object that carries only the saved ARN.
                    Subscription subscription = GetSubscriptionByEndpoint(new Endpoint { EndpointArn = endpointArn });
                    if (subscription != null)
                    {
                        _sns.Unsubscribe(subscription.SubscriptionArn);
                    }
                }

                return true;
            }
            catch (InvalidParameterException parameterException)
            {
                // Try to handle an occurrence of a previous stored subscription not cleaned correctly
                Match match = RxExtractTokenFromException.Match(parameterException.Message);
                if (match.Success && match.Groups[1].Success)
                {
                    // Re-enable the existing endpoint and update its attributes
                    _sns.SetEndpointAttributes(
                        new SetEndpointAttributesRequest
                        {
                            EndpointArn = match.Groups[1].Value, 
                            Attributes = new Dictionary<string, string>
                            {
                                { AmazonAttrEnabled, "true" },
                                { AmazonAttrToken, subscribeArgs.Token },
                                {
                                    AmazonAttrCustomUserData,
                                    string.Format(
                                        "{0}{3}{1}{3}{2}", _keyApiUserName, subscribeArgs.ResourceId, subscribeArgs.Id, CustomUserDataSeparator)
                                }
                            }
                        });

                    return true;
                }

                // Failure is failure. Log and carry on
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, parameterException.StackTrace);

                return false;
            }
            catch (Exception ex)
            {
                LogEventSource.Log.CriticalFailure(Guid.Empty, Guid.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, ex.StackTrace);
                return false;
            }
        }

        #endregion

        #region Methods

        private static string BuildTopicName(string visualFriendly, string uniqueDecoration)
        {
            visualFriendly.ArgumentIsNotNull("visualFriendly");
            uniqueDecoration.ArgumentIsNotNull("uniqueDecoration");

            // We want our topic name to possess a few unique traits when possible. We want to cut it down if necessary too. Lastly, we're converting unsupported chars to an underscore
            string asText = RxAmazonSanitize.Replace(visualFriendly.Substring(0, Math.Min(256 - uniqueDecoration.Length - 1, visualFriendly.Length)) + "-" + uniqueDecoration, "_");
            // When the key alone is 256 characters or longer, the Substring length above is
            // negative and throws; this final cut covers only the result length.
            return asText.Length > 256 ? asText.Substring(0, 256) : asText;
        }

        private static int GetEndpointAlbezoId(Endpoint endpoint)
        {
            // Custom user data has 3 pieces in it. The api user name, resource guid, and the Albezo endpoint id we need for callbacks and unsubscribing reasons
            endpoint.ArgumentIsNotNull("endpoint");
            string[] instanceResourceAlbezoId = endpoint.Attributes[AmazonAttrCustomUserData].Split(new[] { CustomUserDataSeparator }, StringSplitOptions.None);

            // Returns -1 when the data does not have exactly three parts or the id is blank. A
            // non-numeric id makes Convert.ToInt32 throw.
            return instanceResourceAlbezoId.Length == 3 && !string.IsNullOrWhiteSpace(instanceResourceAlbezoId[2]) ? Convert.ToInt32(instanceResourceAlbezoId[2]) : -1;
        }

        private Endpoint GetEndpointByToken(string token, string arnApplication)
        {
            // We're going to iterate over each device looking for our token. Stop once it is found
            arnApplication.ArgumentIsNotNullOrWhiteSpace("arnApplication");
            token.ArgumentIsNotNullOrWhiteSpace("token");

            var findRequest = new ListEndpointsByPlatformApplicationRequest { PlatformApplicationArn = arnApplication };

            do
            {
                ListEndpointsByPlatformApplicationResponse result = _sns.ListEndpointsByPlatformApplication(findRequest);
                // The match is exact and case-sensitive on the token, and only the first match in
                // the earliest page is returned.
                Endpoint endpoint = result.Endpoints.Find((ep) => ep.Attributes[AmazonAttrToken].Equals(token));

                if (endpoint != null)
                {
                    return endpoint;
                }

                findRequest.NextToken = result.NextToken;
            }
            while (findRequest.NextToken != null);

            return null;
        }

        private IEnumerable<Endpoint> GetEndpointsByResource(Guid resourceId, string arnApplication)
        {
            // Go thru the endpoints and collect every one tied to the specific resource
            arnApplication.ArgumentIsNotNullOrWhiteSpace("arnApplication");
            if (resourceId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("resourceId");
            }

            var findRequest = new ListEndpointsByPlatformApplicationRequest { PlatformApplicationArn = arnApplication };
            var result = new List<Endpoint>();

            // Dashes in the GUID are escaped and matching ignores case; the API user name is
            // inserted without escaping, so regex characters in it would change the pattern.
            var patternMatchResource = string.Format(@"^{0}:{1}:.+?$", _keyApiUserName, resourceId.ToString().Replace("-", @"\-"));
            var rxEndpointResource = new Regex(patternMatchResource, RegexOptions.IgnoreCase);

            // Work thru the endpoints and hit what matches this resource only
            ListEndpointsByPlatformApplicationResponse response;
            do
            {
                response = _sns.ListEndpointsByPlatformApplication(findRequest);
                result.AddRange(response.Endpoints.Where((ep) => rxEndpointResource.IsMatch(ep.Attributes[AmazonAttrCustomUserData])));

                findRequest.NextToken = response.NextToken;
            }
            while (response.NextToken != null);

            return result;
        }

        private Subscription GetSubscriptionByEndpoint(Endpoint endpoint)
        {
            // Find the subscription entry to pass to Unsubscribe method
            endpoint.ArgumentIsNotNull("endpoint");
            var findRequest = new ListSubscriptionsByTopicRequest();
            findRequest.TopicArn = _arnTopic;

            // Search thru the list looking for matching endpoint ARN
            ListSubscriptionsByTopicResponse response;
            do
            {
                response = _sns.ListSubscriptionsByTopic(findRequest);
                // Pages are scanned until the first subscription whose endpoint equals the ARN;
                // the result is null when none matches.
                Subscription subscription = response.Subscriptions.Find((s) => s.Endpoint.Equals(endpoint.EndpointArn));

                if (subscription != null)
                {
                    return subscription;
                }

                findRequest.NextToken = response.NextToken;
            }
            while (response.NextToken != null);

            return null;
        }

        #endregion
    }
}
